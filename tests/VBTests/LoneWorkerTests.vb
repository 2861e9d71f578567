' 013 pelritoLoneWorkerBackground: the lone-worker monitor, driven through its keypad and timer.
Public Class LoneWorkerTests
    ''' <summary>
    ''' Each form gets a user name on top of the given settings and is then shown and activated,
    ''' because activation decides between asking for a PIN and resuming.
    ''' </summary>
    Private Shared Function Open(ParamArray settings() As String) As pelrito.Form1
        FreshConfig(settings.Concat({"USERNAME:""Bob"","}).ToArray())
        Dim f As New pelrito.Form1
        f.Show()
        Raise(f, "Form1_Activated")
        Return f
    End Function

    ''' <summary>
    ''' One call is one timer tick; 60 ticks make the five-minute check-in, so a tick stands for
    ''' five seconds.
    ''' </summary>
    Private Shared Sub Tick(f As pelrito.Form1, times As Integer)
        For i = 1 To times
            Raise(f, "TimerReShow_Tick")
        Next
    End Sub

    <Fact>
    Public Sub StartsTrackingWithThePin()
        Dim f = Open()
        Assert.True(f.mySIP.Visible)
        Press(f.mySIP, "1234")
        ' The queued message carries an id of P plus eleven digits, and its body names the user
        ' and the start time.
        Assert.Matches("^&msgId=P\d{11}&sRecipient=lone.worker@mail.example&sTitle=K-Mobile Lone Worker Message&sBody=Bob STARTED Lone Worker tracking at ", QueuedMessages())
        Assert.Equal("Active", pelritoUtils.GetConfigSetting("LONEWORKER"))
        Assert.False(f.Visible)
        Assert.True(f.TimerReShow.Enabled)
        f.Close()
    End Sub

    <Fact>
    Public Sub APinTypedWithQuickTapsIsTakenWhole()
        Dim f = Open()
        ' under Mono a second tap within half a second arrives as DoubleClick, on the key's text, picture or face
        For Each tap In {("1", "OnClick", 0), ("2", "OnDoubleClick", 0), ("3", "OnDoubleClick", 1), ("4", "OnDoubleClick", 2)}
            Dim key = f.mySIP.Controls.OfType(Of pelrito.mButton)().First(Function(b) b.lblExtraText.Text = tap.Item1)
            Dim target = {key.lblExtraText, key.picBtn, CType(key, Control)}(tap.Item3)
            ' OnClick and OnDoubleClick are protected members of Control, so they can only be
            ' fired through reflection with NonPublic.
            GetType(Control).GetMethod(tap.Item2, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, {EventArgs.Empty})
        Next
        ' Tracking starts only if every double click counted as a digit and the four-digit PIN was
        ' complete.
        Assert.Equal("Active", pelritoUtils.GetConfigSetting("LONEWORKER"))
        f.Close()
    End Sub

    <Fact>
    Public Sub ThePinCanBeSetInKConfig()
        ' A PIN in the settings replaces 1234, the one the other tests type.
        Dim f = Open("LONEWORKERPIN:""4321"",")
        Press(f.mySIP, "4321")
        Assert.Equal("Active", pelritoUtils.GetConfigSetting("LONEWORKER"))
        f.Close()
    End Sub

    <Fact>
    Public Sub AWrongPinAtStartClosesWithoutTracking()
        Dim f = Open()
        Press(f.mySIP, "9999")
        Assert.True(f.IsDisposed)
        Assert.Equal("", QueuedMessages())
        ' A setting that was never written reads back as an empty string.
        Assert.Equal("", pelritoUtils.GetConfigSetting("LONEWORKER"))
    End Sub

    <Fact>
    Public Sub ResumesWithoutAskingWhenActive()
        Dim f = Open("LONEWORKER:""Active"",")
        Assert.False(f.mySIP.Visible)
        Assert.False(f.Visible)
        Assert.True(f.TimerReShow.Enabled)
        f.Close()
    End Sub

    <Fact>
    Public Sub AsksForACheckInEveryFiveMinutes()
        Dim f = Open("LONEWORKER:""Active"",")
        Tick(f, 59)
        Assert.False(f.Visible)
        Tick(f, 1)
        Assert.True(f.mySIP.Visible)
        ' The check-in keypad has no Next or Cancel, so the PIN is the only way to answer it.
        Assert.False(f.mySIP.mButtonNext.Visible)
        Assert.False(f.mySIP.mButtonCancel.Visible)
        Press(f.mySIP, "1234")
        Assert.Contains("Bob Checked in successfully at ", QueuedMessages())
        Assert.False(f.Visible)
        f.Close()
    End Sub

    <Fact>
    Public Sub AMissedCheckInIsReportedOnce()
        Dim f = Open("LONEWORKER:""Active"",")
        ' The prompt comes at tick 60 and five more ticks pass quietly, so the failure message
        ' first appears on tick 66.
        Tick(f, 65)
        Assert.Equal("", QueuedMessages())
        Tick(f, 1)
        Assert.Contains("Bob FAILED to complete a Lone Worker response at ", QueuedMessages())
        Press(f.mySIP, "0000")   ' a wrong PIN asks again
        Assert.True(f.mySIP.Visible)
        f.Close()
    End Sub

    <Fact>
    Public Sub EndsWithThePinWhenAskedToDisable()
        Dim f = Open("LONEWORKER:""Active"",")
        ' A LoneWorker.txt holding Disable is a request to end tracking; the next tick deletes it
        ' and shows the keypad.
        File.WriteAllText(Path.Combine(Temp, "LoneWorker.txt"), "Disable")
        Tick(f, 1)
        Assert.False(File.Exists(Path.Combine(Temp, "LoneWorker.txt")))
        Assert.True(f.Visible)
        Press(f.mySIP, "1234")
        Assert.Contains("Bob ENDED Lone Worker tracking at ", QueuedMessages())
        ' Ending leaves the setting as On - Suspended rather than clearing it.
        Assert.Equal("On - Suspended", pelritoUtils.GetConfigSetting("LONEWORKER"))
        Assert.True(f.IsDisposed)
    End Sub

    <Fact>
    Public Sub AWrongPinAtEndKeepsAnOverdueCheckInDue()
        Dim f = Open("LONEWORKER:""Active"",")
        ' Tick 60 makes a check-in due; 60 + 1 + 5 = 66 shows that a wrong PIN at the end prompt
        ' keeps the original deadline.
        Tick(f, 60)
        File.WriteAllText(Path.Combine(Temp, "LoneWorker.txt"), "Disable")
        Tick(f, 1)
        Press(f.mySIP, "0000")
        Assert.True(f.mySIP.Visible)
        Tick(f, 5)
        Assert.Contains("Bob FAILED to complete a Lone Worker response at ", QueuedMessages())
        f.Close()
    End Sub

    <Fact>
    Public Sub EndLinkHideAndClose()
        Dim f = Open("LONEWORKER:""Active"",")
        f.Show()
        ' The end link asks for the PIN just as a disable request does, whereas hide only hides
        ' and close disposes.
        Raise(f, "lnkend_Click")
        Assert.True(f.mySIP.Visible)
        Press(f.mySIP, "1111")   ' a wrong PIN keeps tracking
        Assert.Equal("Active", pelritoUtils.GetConfigSetting("LONEWORKER"))
        f.Show()
        Raise(f, "lnkHide_Click")
        Assert.False(f.Visible)
        Raise(f, "lnkClose_Click")
        Assert.True(f.IsDisposed)
    End Sub
End Class

' 013's tiles: a record tile with no symbol image asks for a preview of its feature once.
Public Class TileTests
    <Fact>
    Public Sub ARecordTileWithoutASymbolAsksForItsFeaturePreviewOnce()
        Dim tile As New pelrito.mButton
        Dim asked As New List(Of String)
        AddHandler tile.eRequestSymbolPreview, Sub(ByRef pic As PictureBox, feature As String) asked.Add(feature)
        ' The last argument makes this a record tile for the Tree feature, which is the name the
        ' event must carry.
        tile.ConfigureButton(0, 0, 1, 1, "", "Tree", False, "DoRecord:Tree")
        ' A 1x1 bitmap gives the paint handler a real Graphics object without drawing anything
        ' visible.
        Dim paint As New PaintEventArgs(Graphics.FromImage(New Bitmap(1, 1)), Rectangle.Empty)
        Raise(tile, "picBtn_Paint", paint)
        ' The second paint must not raise the request again, so the tile has to remember that it
        ' already asked.
        Raise(tile, "picBtn_Paint", paint)
        Assert.Equal({"Tree"}, asked.ToArray())
    End Sub
End Class
