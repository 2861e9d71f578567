' 007 EasyWebcam: photos from the camera app (its stand-in) through the form's timer and keys.
Public Class WebcamTests
    ''' <summary>
    ''' Imports are watched for in this folder, which every test empties first.
    ''' </summary>
    Private Shared ReadOnly Pictures As String = Environment.GetFolderPath(Environment.SpecialFolder.MyPictures)

    Private Shared Function Preview(n As Object) As String
        ' Preview n is the nth imported photo, pelritoPreview1.jpg onwards, in the temp folder.
        Return Path.Combine(Temp, "pelritoPreview" & n & ".jpg")
    End Function

    Private Shared Function Open() As Easy_Webcam.Form1
        FreshConfig("WORKFLOW:""PLOTBOX"",")
        If Directory.Exists(Pictures) Then Directory.Delete(Pictures, True)
        Directory.CreateDirectory(Pictures)
        Dim f As New Easy_Webcam.Form1
        f.Show()
        ' The timer is stopped so that every tick in the tests is raised by hand.
        f.Timer1.Enabled = False
        Raise(f, "Timer1_Tick")                  ' the first tick counts the photos already there
        Return f
    End Function

    ''' <summary>Waits for the camera's next photo, then lets the timer import it.</summary>
    Private Shared Sub Import(f As Easy_Webcam.Form1, count As Integer)
        ' count is the preview number this import must produce; the timer is disabled again in
        ' case the form re-enabled it, so exactly one tick does the import.
        Assert.True(WaitFor(Function() Directory.GetFiles(Pictures, "*.JPG").Length > 0))
        f.Timer1.Enabled = False
        Raise(f, "Timer1_Tick")
        Assert.True(File.Exists(Preview(count)))
    End Sub

    Private Shared Sub Key(f As Easy_Webcam.Form1, k As Keys)
        ' The key goes through a handler that may ask a question, and any dialog it shows is
        ' answered Yes.
        AnswerDialogs(Sub() Raise(f, "Form1_KeyDown", New KeyEventArgs(k)), "Yes")
    End Sub

    Private Shared Sub Shutter()
        ' In these tests, an empty .shutter file named after the camera app is what brings the
        ' next photo.
        File.WriteAllText(Path.Combine(Pictures, "Yuma2Camera.shutter"), "")
    End Sub

    <Fact>
    Public Sub TakesAddsDiscardsAndFinishesPhotos()
        Dim f = Open()
        Import(f, 1)                             ' the photo the camera takes as it starts
        Assert.NotNull(f.picMini1.Image)
        ' An imported photo is taken out of Pictures, so none is left there.
        Assert.Empty(Directory.GetFiles(Pictures, "*.JPG"))
        For n = 2 To 3
            Key(f, Keys.F1)                      ' add another
            Raise(f, "Timer1_Tick")
            Shutter()
            Import(f, n)
        Next
        Dim third = File.ReadAllBytes(Preview(3))
        Raise(f, "picMini2_Click")               ' view it large
        Assert.Equal(Preview(2).Replace("/", "\"), CStr(f.picLarge.Tag).Replace("/", "\"))
        ' Discarding the second photo moves the third photo's file into slot 2 and empties the
        ' third thumbnail.
        Key(f, Keys.F2)                          ' discard: the third moves up to second
        Assert.Equal(third, File.ReadAllBytes(Preview(2)))
        Assert.Null(f.picMini3.Image)
        Key(f, Keys.F3)                          ' finish
        Assert.True(f.IsDisposed)
        ' Finishing leaves the photo count, 2, in pelritoPreview.jpg, next to the text file
        ' checked below.
        Assert.Equal("2", File.ReadAllText(Path.Combine(Temp, "pelritoPreview.jpg")))
        Assert.Equal("False,Single", File.ReadAllText(Path.Combine(Temp, "pelritoPreview.txt")))
        Threading.Thread.Sleep(500)
        Assert.False(EndStarted("Yuma2Camera.exe"))   ' the camera app was ended
    End Sub

    <Fact>
    Public Sub ACountThatRisesWithNoNewPhotoKeepsPolling()
        Dim f = Open()
        ' The camera app is ended first so it adds no photos during the test.
        EndStarted("Yuma2Camera.exe")
        Dim old = Path.Combine(Pictures, "OLD.JPG")
        File.WriteAllText(old, "old")
        ' A file dated years back raises the count without being new, so the form reports no new
        ' photos and keeps polling.
        File.SetCreationTime(old, New Date(2010, 1, 1))
        File.SetLastWriteTime(old, New Date(2010, 1, 1))
        AnswerDialogs(Sub() Raise(f, "Timer1_Tick"), "OK")   ' "No new photos"
        Assert.True(f.Timer1.Enabled)
        f.Close()
    End Sub

    <Fact>
    Public Sub TheLastThumbnailDiscardsTheNewestOfSixAndAMissingOneIsNotOpened()
        Dim f = Open()
        EndStarted("Yuma2Camera.exe")
        For n = 1 To 6
            Using b As New Bitmap(8, 8)
                ' Each preview differs in the red value of one pixel, so the byte comparisons
                ' below can tell them apart.
                b.SetPixel(0, 0, Color.FromArgb(n, 0, 0))
                b.Save(Preview(n), Imaging.ImageFormat.Jpeg)
            End Using
        Next
        ' Setting the private count to 6 and calling LoadImages stands in for six earlier imports.
        f.GetType().GetField("_iPhotoCount", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(f, 6)
        f.GetType().GetMethod("LoadImages", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, Nothing)
        Dim fifth = File.ReadAllBytes(Preview(5))
        Raise(f, "picMini5_Click")
        ' picMini5 is the last thumbnail, and with six photos F2 there removes preview 6, leaving
        ' preview 5 unchanged.
        Key(f, Keys.F2)                          ' discard the sixth, shown in the last thumbnail
        Assert.Equal(fifth, File.ReadAllBytes(Preview(5)))
        Assert.False(File.Exists(Preview(6)))
        File.Delete(Preview(2))
        ' A preview deleted behind the form's back brings an Image Not Found message instead of
        ' being opened.
        AnswerDialogs(Sub() Raise(f, "picMini2_Click"), "OK")   ' "Image Not Found"
        f.Close()
    End Sub

    <Fact>
    Public Sub TheNewestPhotoIsTakenOnceItStopsGrowing()
        Dim f = Open()
        EndStarted("Yuma2Camera.exe")
        Dim older = Path.Combine(Pictures, "B.JPG"), newer = Path.Combine(Pictures, "A.JPG")
        File.WriteAllText(older, "old")
        File.SetCreationTime(older, Now.AddMinutes(-5))
        ' The pause puts more than a second between the two files' creation.
        Threading.Thread.Sleep(1100)
        Dim jpg As New MemoryStream
        Using b As New Bitmap(64, 48)
            b.Save(jpg, Imaging.ImageFormat.Jpeg)
        End Using
        ' Five appends of length\5+1 bytes; for a 1000-byte file that is 201 bytes each, and 196
        ' for the last.
        Dim bytes = jpg.ToArray(), part = bytes.Length \ 5 + 1
        Dim grow As New Threading.Thread(Sub()
                                              For i = 0 To bytes.Length - 1 Step part   ' the camera writes it in five goes
                                                  Using s As New FileStream(newer, FileMode.Append)
                                                      s.Write(bytes, i, Math.Min(part, bytes.Length - i))
                                                  End Using
                                                  Threading.Thread.Sleep(500)
                                              Next
                                          End Sub)
        grow.Start()
        Threading.Thread.Sleep(200)
        ' Only 200 ms in, just the first part exists, yet A already counts as the newest because
        ' it was created later than B, whatever the names say.
        Assert.Equal(newer, f.GetType().GetMethod("FindLastPhoto", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, Nothing))
        Raise(f, "Timer1_Tick")
        ' The tick has to wait until the size stops changing, so the preview ends up byte for byte
        ' equal to all five writes.
        Assert.Equal(bytes, File.ReadAllBytes(Preview(1)))   ' copied only once all five writes were in

        f.Close()
    End Sub
End Class
