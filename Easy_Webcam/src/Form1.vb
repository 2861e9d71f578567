' Launches an external camera program, hides this form, and polls the user's Pictures folder on
' Timer1 until the count of JPG files rises. It then takes the newest file by creation time, waits
' for its size to settle, copies it to a numbered preview file in the temp folder and deletes the
' original. The form shows up to five thumbnails and a large view; discarding one shifts the later
' numbered files down by one. ResetForNextPhoto must run before each capture, because it sets the
' copy target and arms the timer so that the next tick records a fresh baseline count. Finish
' stops the camera and writes result files for the caller, then closes.
Imports System.IO

Public Class Form1

    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private _sFileJPG As String
    Private _sMyPhotos As String
    ''' <summary>
    ''' Baseline JPG count in Pictures, taken on the first tick; any higher count on a later tick
    ''' means a new photo.
    ''' </summary>
    Private _iInitialJPGCount As Integer
    Private _CameraProcess As Process
    ''' <summary>
    ''' Number of accepted photos; preview files are numbered 1 to this value.
    ''' </summary>
    Private _iPhotoCount As Integer
    ''' <summary>
    ''' Number of the preview shown in picLarge, or 0 for none; btnDiscard uses it to pick which
    ''' file to remove and how far to shift.
    ''' </summary>
    Private _iLoadedPhotoNum As Integer
    ''' <summary>
    ''' Makes the next tick record the baseline instead of comparing against it.
    ''' </summary>
    Private _bFirstTick As Boolean
    Private _bIsPlotBox As Boolean = False
    Private _bAutoStartCamera As Boolean = False
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Sub ResetForNextPhoto(ByVal iPhotoCount As Integer)
        On Error Resume Next

        ' The target is numbered one past the current count, so with 2 photos the next copy goes
        ' to pelritoPreview3.jpg.
        _sFileJPG = pelritoUtils.GetTempFolder & "\pelritoPreview" & (iPhotoCount + 1) & ".jpg"
        Dim di As New IO.DirectoryInfo(System.Environment.GetFolderPath(Environment.SpecialFolder.MyPictures))
        _sMyPhotos = di.FullName

        ' Clearing the target first matters because CopyAcceptedFile's File.Copy does not
        ' overwrite and would fail on a leftover file.
        File.Delete(_sFileJPG)


        If System.IO.File.Exists(_sFileJPG) = True Then
            MessageBox.Show("Unable to Delete Preview JPG")
        End If
        _bFirstTick = True
        Timer1.Enabled = True

    End Sub
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Sub Form1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        ' Every key press is suppressed; only F1, F2 and F3 act, as Another, Discard and Finish.
        e.SuppressKeyPress = True
        If e.KeyCode = Keys.F1 Then
            btnAnother_Click(Nothing, Nothing)
        End If
        If e.KeyCode = Keys.F2 Then
            btnDiscard_Click(Nothing, Nothing)
        End If
        If e.KeyCode = Keys.F3 Then
            btnFinish_Click(Nothing, Nothing)
        End If


    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        _iPhotoCount = 0

        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None

        ' The PLOTBOX workflow (any letter case) is the only case that writes the review and
        ' plot-size text file on Finish.
        If pelritoUtils.GetConfigSetting("WORKFLOW").ToUpper = "PLOTBOX" Then
            _bIsPlotBox = True
        End If


        If _bAutoStartCamera = False And _bIsPlotBox = False Then
            Me.WindowState = FormWindowState.Normal
        End If


        cboPlotSize.SelectedIndex = 0
        ' Removes the text result of an earlier session, so only this session's Finish can leave
        ' one.
        pelritoUtils.DeleteFile(pelritoUtils.GetTempFolder & "\pelritoPreview.txt")

        ' With the count at 0, the first capture goes to pelritoPreview1.jpg.
        ResetForNextPhoto(_iPhotoCount)

        StartCamera()

    End Sub

    Private Sub StartCamera()

        Dim sPath As String


        sPath = IO.Path.GetFullPath("c:\program files\Trimble\Camera\Yuma2Camera.exe")

        ' If the program is missing, no process is stored; KillCameraApp's Try then absorbs the
        ' failed Kill.
        If System.IO.File.Exists(sPath) = False Then
            MessageBox.Show("Yuma Camera App not found")
            Exit Sub
        End If

        Dim startinfo As System.Diagnostics.ProcessStartInfo

        startinfo = New System.Diagnostics.ProcessStartInfo()

        startinfo.FileName = sPath
        startinfo.Arguments = ""
        Try
            _CameraProcess = System.Diagnostics.Process.Start(startinfo)
        Catch
            MessageBox.Show("Problem Starting Camera")
        End Try

    End Sub


    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function FindLastPhoto() As String

        Dim aFiles() As String
        Dim sFilepath As String
        Dim iDate As Date
        Dim iFileDate As Date

        ' Picks the file with the latest creation time; the strict comparison keeps the first one
        ' found on a tie, and "" comes back when nothing qualifies.
        aFiles = Directory.GetFiles(_sMyPhotos, "*.JPG")
        iDate = DateSerial(2014, 1, 1)
        FindLastPhoto = ""

        For Each sFilepath In aFiles

            iFileDate = File.GetCreationTime(sFilepath)

            If iFileDate > iDate Then
                iDate = iFileDate
                FindLastPhoto = sFilepath
            End If
        Next

    End Function
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Sub LoadPictureBox(ByVal pic As PictureBox, ByVal sJPG As String)

        If sJPG = vbNullString Then
            Exit Sub
        End If
        If sJPG = "" Then
            Exit Sub
        End If

        If System.IO.File.Exists(sJPG) = False Then
            MsgBox("Image Not Found:" & sJPG)
            Exit Sub
        End If

        Dim sr As New StreamReader(sJPG)

        pic.Image = New Bitmap(sr.BaseStream)
        ' The path kept in Tag is what the thumbnail click handlers and btnDiscard later read to
        ' know which file is shown.
        pic.Tag = sJPG
        sr.Close()

    End Sub

    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function getPictureBoxByIndex(ByVal i As Integer) As PictureBox
        If i = 1 Then
            Return picMini1
        End If
        If i = 2 Then
            Return picMini2
        End If
        If i = 3 Then
            Return picMini3
        End If
        If i = 4 Then
            Return picMini4
        End If
        ' Every index above 4 maps to picMini5, so from the fifth photo on, each newer preview
        ' overwrites that box.
        Return picMini5
    End Function

    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Sub LoadImages()

        Dim sJPG As String
        Dim iCount As Integer

        sJPG = ""
        ' Staying at 0 when there are no photos makes btnDiscard do nothing.
        _iLoadedPhotoNum = 0

        picMini1.Image = Nothing
        picMini2.Image = Nothing
        picMini3.Image = Nothing
        picMini4.Image = Nothing
        picMini5.Image = Nothing
        picLarge.Image = Nothing

        ' After the loop, sJPG holds the highest-numbered path, e.g. pelritoPreview3.jpg with 3
        ' photos, and that goes into picLarge; it stays "" only when the count is 0.
        For iCount = 1 To _iPhotoCount
            sJPG = pelritoUtils.GetTempFolder & "\pelritoPreview" & iCount & ".jpg"
            If System.IO.File.Exists(sJPG) Then
                LoadPictureBox(getPictureBoxByIndex(iCount), sJPG)
            End If

        Next

        If sJPG = "" Then
            Exit Sub
        End If

        LoadPictureBox(picLarge, sJPG)
        _iLoadedPhotoNum = _iPhotoCount


    End Sub

    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Sub CopyAcceptedFile(ByVal sNewJPG As String)

        IO.File.Copy(sNewJPG, _sFileJPG)

        If System.IO.File.Exists(_sFileJPG) Then
            ' Waits about 1.1 seconds before deleting the original; a failed delete is ignored and
            ' the photo stays in Pictures.
            pelritoUtils.pauseForSecs(1.1)
            Try
                File.Delete(sNewJPG)
            Catch
            End Try

            ' The count rises only once the copy exists, so LoadImages picks up the new file as
            ' the highest number.
            _iPhotoCount = _iPhotoCount + 1
            LoadImages()

        End If

    End Sub

    Private Sub KillCameraApp()
        Try
            _CameraProcess.Kill()
        Catch
        End Try
    End Sub

    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function isCameraStillRunning() As Boolean

        ' The static counter makes the HasExited check run first on the seventh call and then on
        ' every sixth; other calls report True.
        Static iCount As Integer

        If iCount > 5 Then
            iCount = 0
            If _CameraProcess.HasExited Then
                isCameraStillRunning = False
                Exit Function
            End If
        End If
        iCount = iCount + 1

        isCameraStillRunning = True
    End Function

    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function WaitTillPhotoStopsGrowing(ByVal sNewJPG) As Boolean

        Dim iFileLen As Integer
        Dim iFileLenAfter As Integer

        ' Reads the length every 1.1 seconds and returns only when two readings match, e.g. 200,
        ' 350, 350 returns after the second pause; there is no other exit.
        iFileLen = pelritoUtils.GetFileLength(sNewJPG)
Loop1:
        pelritoUtils.pauseForSecs(1.1)
        iFileLenAfter = pelritoUtils.GetFileLength(sNewJPG)
        If iFileLenAfter = iFileLen Then
            WaitTillPhotoStopsGrowing = True
            Exit Function
        Else
            iFileLen = iFileLenAfter
        End If

        GoTo Loop1

    End Function

    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        Dim sNewJPG As String
        Dim iNewCount As Integer

        ' Disabling on entry keeps ticks from stacking up during the blocking waits and message
        ' boxes; the timer is turned back on only on paths that keep polling.
        Timer1.Enabled = False
        If _bFirstTick Then
            _bFirstTick = False
            ' The baseline is taken just before hiding, so the photos the camera saves afterwards
            ' are the only ones counted as new.
            _iInitialJPGCount = pelritoUtils.GetFileCount(_sMyPhotos, "*.JPG")
            WindowState = FormWindowState.Minimized
            Me.Hide()
        Else
            iNewCount = pelritoUtils.GetFileCount(_sMyPhotos, "*.JPG")
            lblCurrent.Text = iNewCount
            lblInitialCount.Text = _iInitialJPGCount


            If iNewCount > _iInitialJPGCount Then
                lblLoading.Visible = True
                Me.Show()
                WindowState = FormWindowState.Maximized
                sNewJPG = FindLastPhoto()
                If sNewJPG = "" Then
                    MessageBox.Show("No new photos")
                    ' The photos there now are taken as seen, and polling goes on for the next one.
                    _iInitialJPGCount = iNewCount
                    lblLoading.Visible = False
                    Timer1.Enabled = True
                    Exit Sub
                End If
                lblNew.Text = Path.GetFileNameWithoutExtension(sNewJPG)

                ' Copying only after the size has stopped changing means the copy is taken from a
                ' file that has finished growing.
                WaitTillPhotoStopsGrowing(sNewJPG)
                CopyAcceptedFile(sNewJPG)
                btnFinish.Focus()
                lblLoading.Visible = False
                ' Leaves without turning the timer back on, so polling stops until Another or F1
                ' runs ResetForNextPhoto, which takes a new baseline.
                Exit Sub
            End If

        End If

        Timer1.Enabled = True
    End Sub


    Private Sub lblNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblNew.Click

    End Sub


    Private Sub btnAnother_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAnother.Click
        ' The new target is one past the current count, and the previous capture's baseline is
        ' replaced on the first tick.
        ResetForNextPhoto(_iPhotoCount)
    End Sub

    Private Sub btnFinish_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFinish.Click

        KillCameraApp()

        If _iPhotoCount > 0 Then
            If _bIsPlotBox = True Then
                ' Writes the review flag and the chosen plot size as one line, e.g.
                ' "True,<selected size>".
                pelritoUtils.WriteCompleteFile(pelritoUtils.GetTempFolder & "\pelritoPreview.txt", CStr(chkReview.Checked) & "," & cboPlotSize.SelectedItem)
            End If

            ' The .jpg file holds the photo count as text, e.g. "3", and it is written only when
            ' at least one photo was kept.
            pelritoUtils.WriteCompleteFile(pelritoUtils.GetTempFolder & "\pelritoPreview.jpg", CStr(_iPhotoCount))

        End If

        Me.Close()

    End Sub

    Private Sub picMini1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picMini1.Click
        LoadPictureBox(picLarge, picMini1.Tag)
        _iLoadedPhotoNum = 1
    End Sub

    Private Sub picMini2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picMini2.Click
        LoadPictureBox(picLarge, picMini2.Tag)
        _iLoadedPhotoNum = 2
    End Sub

    Private Sub picMini3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picMini3.Click
        LoadPictureBox(picLarge, picMini3.Tag)
        _iLoadedPhotoNum = 3
    End Sub

    Private Sub picMini4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picMini4.Click
        LoadPictureBox(picLarge, picMini4.Tag)
        _iLoadedPhotoNum = 4
    End Sub

    Private Sub picMini5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picMini5.Click
        LoadPictureBox(picLarge, picMini5.Tag)
        ' From the fifth photo on, the last thumbnail shows the newest one.
        _iLoadedPhotoNum = Math.Max(5, _iPhotoCount)
    End Sub

    Private Sub btnDiscard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDiscard.Click

        Dim sCurrent As String
        Dim sNext As String
        Dim i As Integer


        ' A photo must be showing in picLarge and at least one must exist, or nothing is
        ' discarded.
        If _iLoadedPhotoNum <= 0 Or _iPhotoCount <= 0 Then
            Exit Sub
        End If

        If MsgBox("Discard Image " & _iLoadedPhotoNum & "/" & _iPhotoCount, vbYesNo) <> vbYes Then
            Exit Sub
        End If

        If pelritoUtils.DeleteFile(picLarge.Tag) = False Then
            MsgBox("Problem Deleting:" & picLarge.Tag)
            Exit Sub
        End If

        ' Removing the highest-numbered photo needs no renumbering; any other removal closes the
        ' gap.
        If _iLoadedPhotoNum = _iPhotoCount Then
            MsgBox("Simple Delete:" & picLarge.Tag)
        Else
            If _iLoadedPhotoNum < _iPhotoCount Then

                ' For example, with 4 photos and number 2 discarded, 3 is copied onto 2 and 4 onto
                ' 3; file 4 stays on disk, but the count drops to 3, so LoadImages ignores it and
                ' the next ResetForNextPhoto deletes it before reuse.
                For i = _iLoadedPhotoNum + 1 To _iPhotoCount
                    MsgBox("Move i:" & i)

                    sCurrent = pelritoUtils.GetTempFolder & "\pelritoPreview" & i & ".jpg"
                    sNext = pelritoUtils.GetTempFolder & "\pelritoPreview" & i - 1 & ".jpg"
                    File.Copy(sCurrent, sNext, True)
                Next


            End If
        End If
        _iPhotoCount = _iPhotoCount - 1
        LoadImages()

    End Sub

    Private Sub picLarge_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picLarge.Click

    End Sub

End Class
