' 005 pelritoDeviceSplash: the device splash, driven through its labels, keypad and timers.
Public Class SplashTests
    ''' <summary>
    ''' Three K-Config entries, each ending with a comma like the config lines. Some tests append
    ''' further entries to them.
    ''' </summary>
    Private Shared ReadOnly Config As String() = {"COMPANY:""Acme"",", "DEVICE:""D1"",", "USERNAME:""Bob"","}

    ''' <summary>
    ''' Writes the settings into a fresh config before building the form, so the labels show them as
    ''' soon as it opens.
    ''' </summary>
    Private Shared Function Open(ParamArray settings() As String) As pelrito.Form1
        FreshConfig(settings)
        Dim f As New pelrito.Form1
        f.Show()
        Return f
    End Function

    ''' <summary>The start-up tick, then a tap low on the splash.</summary>
    Private Shared Sub StartAndTap(f As pelrito.Form1)
        Raise(f, "TimerStart_Tick")
        ' The tap lands 5 pixels in from the left and 5 above the form's bottom edge.
        Raise(f, "picSplash_MouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, f.Height - 5, 0))
    End Sub

    Private Shared Sub Tap(label As pelrito.myClickableLabel)
        Raise(label, "myClickableLabel_Click")
    End Sub

    <Fact>
    Public Sub ShowsTheSettingsAndATapStartsTheMainProgram()
        Dim f = Open(Config)
        Assert.Equal("Acme", f.mylnkCompany.GetText())
        Assert.Equal("D1", f.mylnkDevID.GetText())
        Assert.Equal("Bob", f.mylblUser.GetText())
        StartAndTap(f)
        ' The tap starts k-mobile.exe, and eight exit-timer ticks are then enough to close the
        ' splash.
        Assert.Contains("k-mobile.exe", Started("k-mobile.exe"))
        For i = 1 To 8
            Raise(f, "TimerExit_Tick")
        Next
        Assert.True(f.IsDisposed)
    End Sub

    <Fact>
    Public Sub ALoginAsksForThePinAndRefusesAWrongOne()
        Dim f = Open(Config.Concat({"LOGIN:""Required"","}).ToArray())
        StartAndTap(f)
        Assert.True(f.mySIP.Visible)
        ' A wrong PIN hides the keypad. A second later nothing has been started and the exit timer
        ' is still off.
        Press(f.mySIP, "0000")
        Assert.False(f.mySIP.Visible)
        Threading.Thread.Sleep(1000)
        Assert.Equal("", Started())
        Assert.False(f.TimerExit.Enabled)
        f.Close()
    End Sub

    <Fact>
    Public Sub TheUserIsTypedOrPickedAndSaved()
        Dim f = Open(Config)
        Tap(f.mylblUser)
        For i = 1 To 3
            ' Three Del presses clear the three letters of Bob before ANN is typed. Next saves the
            ' name both to USERNAME and to the label.
            Press(f.mySIP, "Del", True)
        Next
        Press(f.mySIP, "ANN")
        Raise(f.mySIP.mButtonNext, "mButton_Click")
        Assert.Equal("ANN", pelritoUtils.GetConfigSetting("USERNAME"))
        Assert.Equal("ANN", f.mylblUser.GetText())

        ' With a VALIDUSERS list, pressing a listed name picks it at once: it is saved and the
        ' keypad closes without Next.
        pelritoUtils.SetConfigSetting("VALIDUSERS", "Bob,Carol")
        Tap(f.mylblUser)
        Press(f.mySIP, "Carol", True)
        Assert.Equal("Carol", pelritoUtils.GetConfigSetting("USERNAME"))
        Assert.False(f.mySIP.Visible)
        f.Close()
    End Sub

    <Fact>
    Public Sub AnUnsetCompanyAndDeviceAreSetByTapping()
        Dim f = Open("USERNAME:""Bob"",")
        Tap(f.mylnkCompany)
        ' The company entry needs Next, while the device entry completes by itself at eight
        ' characters.
        Press(f.mySIP, "ACME")
        Raise(f.mySIP.mButtonNext, "mButton_Click")
        Tap(f.mylnkDevID)
        Press(f.mySIP, "DEV00042")   ' eight characters complete the entry
        Assert.Equal("ACME", pelritoUtils.GetConfigSetting("COMPANY"))
        Assert.Equal("DEV00042", pelritoUtils.GetConfigSetting("DEVICE"))
        Tap(f.mylnkCompany)           ' a set company is not edited again
        Assert.False(f.mySIP.Visible)
        f.Close()
    End Sub

    <Fact>
    Public Sub AMissingConfigIsInstalledAndADamagedOneRestored()
        FreshConfig()
        ' With K-Config.txt deleted, opening the form copies install\k-config.txt into its place,
        ' and the company label then shows <Company>.
        File.Delete(Path.Combine(Daldarix, "K-Config.txt"))
        Dim f As New pelrito.Form1
        f.Show()
        Assert.Equal(File.ReadAllText(Path.Combine(AppDir, "install", "k-config.txt")), File.ReadAllText(Path.Combine(Daldarix, "K-Config.txt")))
        Assert.Equal("<Company>", f.mylnkCompany.GetText())
        f.Close()

        ' Thirty SETTINGn:"valuen" lines form the backup. RestoreLostConfig, run until idle, must
        ' copy it back unchanged.
        Dim backup = String.Join("", Enumerable.Range(1, 30).Select(Function(i) "SETTING" & i & ":""value" & i & """," & vbLf))
        File.WriteAllText(Path.Combine(Temp, "K-ConfigBackup.txt"), backup)
        RunUntilIdle(AddressOf pelrito.Form1.RestoreLostConfig)
        Assert.Equal(backup, File.ReadAllText(Path.Combine(Daldarix, "K-Config.txt")))
    End Sub

    <Fact>
    Public Sub StartsTheHelpersTheSettingsAskFor()
        Dim f = Open(Config.Concat({"LONEWORKER:""Active"",", "FALLDETECT:""True"",", "MANAGEDGPRS:""True"","}).ToArray())
        ' The lone-worker helper is started when the form opens, before any tap.
        Assert.True(WaitFor(Function() EndStarted("pelritoLoneWorkerBackground.exe")))
        ' With alert.act in the cache, the tap starts the shock sensor and turns the radio off but
        ' holds k-mobile.exe back. After TimerPreventAppStart ticks, a second tap starts
        ' k-mobile.exe and turns the radio on.
        File.WriteAllText(Path.Combine(Daldarix, "Cache", "alert.act"), "")
        StartAndTap(f)
        Assert.Contains("pelritoShockSensor.exe", Started("pelritoShockSensor.exe"))
        Assert.Contains("WWANRadioPower.exe -a off", Started("WWANRadioPower.exe -a off"))
        Assert.True(WaitFor(Function() File.Exists(Path.Combine(Temp, "alert.cnt"))))   ' torreNia.exe counted a key press
        Assert.DoesNotContain("k-mobile.exe", Started())
        Raise(f, "TimerPreventAppStart_Tick")
        StartAndTap(f)
        Assert.Contains("k-mobile.exe", Started("k-mobile.exe"))
        Assert.Contains("WWANRadioPower.exe -a on", Started())
        f.Close()
    End Sub

    <Fact>
    Public Sub APowerDownMarkerStartsThePowerProgramInstead()
        Dim f = Open(Config)
        ' The marker's text, REBOOT, is passed to pelritoPower.exe as its argument. The marker is
        ' then deleted and k-mobile.exe is not started.
        File.WriteAllText(Path.Combine(Temp, "PowerDown.mrk"), "REBOOT")
        StartAndTap(f)
        Assert.Contains("pelritoPower.exe REBOOT", Started("pelritoPower.exe"))
        Assert.False(File.Exists(Path.Combine(Temp, "PowerDown.mrk")))
        Threading.Thread.Sleep(1000)
        Assert.DoesNotContain("k-mobile.exe", Started())
        f.Close()
    End Sub

    <Fact>
    Public Sub AManagedWipePollsTheTrackerAndWipesOnWipeMe()
        Using tracker As New TrackerStandIn
            Dim f = Open(Config.Concat({"MANAGEDWIPE:""True"",", "TRACKERSERVER:""" & tracker.Url & ""","}).ToArray())
            Directory.CreateDirectory(Path.Combine(Daldarix, "MobileData", "Job1"))
            ' Two messages addressed to Acme and Bob. The ordinary one reaches NewMessages.txt
            ' without its company and user fields.
            File.WriteAllText(Path.Combine(tracker.Folder, "messages.txt"), "Acme|Bob|Meet at the depot" & vbLf & "Acme|Bob|WIPEME" & vbLf)
            Assert.True(f.timerResetCheck.Enabled)
            Raise(f, "timerResetCheck_Tick")
            Dim messages = Path.Combine(Temp, "NewMessages.txt")
            ' The answer is written from the tracker's worker thread: wait for the whole line.
            Assert.True(WaitFor(Function() File.Exists(messages) AndAlso File.ReadAllText(messages).EndsWith(vbLf)))
            Assert.Equal("Meet at the depot" & vbLf, File.ReadAllText(messages))
            ' With these nine ticks the timer has fired ten times, yet the tracker log shows a
            ' single query carrying the company and user.
            For i = 1 To 9
                Raise(f, "timerResetCheck_Tick")
            Next
            Assert.Contains("kmobileCheckForMsgs?sCompany=Acme&sUser=Bob", tracker.Log)
            Assert.Single(tracker.Log.Trim().Split(CChar(vbLf)))   ' one poll in ten ticks of 5 s
            ' After the eleventh tick the MobileData folder is removed, while K-Config.txt is
            ' kept.
            Raise(f, "timerResetCheck_Tick")
            Assert.True(WaitFor(Function() Not Directory.Exists(Path.Combine(Daldarix, "MobileData"))))
            Assert.True(File.Exists(Path.Combine(Daldarix, "K-Config.txt")))
            f.Close()
        End Using
    End Sub
End Class
