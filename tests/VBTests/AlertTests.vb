' 002 torreNia: the lone-worker help and fall alert, started as modMain.main starts it.
Imports torreNia

Public Class AlertTests
    ''' <summary>
    ''' LASTLATLNG is the position the help messages carry, written with six decimals (51.500000,
    ''' -0.120000).
    ''' </summary>
    Private Shared ReadOnly Config As String() = {"USERNAME:""Bob"",", "COMPANY:""Acme"",", "DEVICE:""D1"",", "LONEWORKERNUM:""07700900123"",", "LASTLATLNG:""51.5,-0.12"","}

    ''' <summary>
    ''' Markers are files in Daldarix/temp that record presses, pending alerts and SMS requests
    ''' between launches.
    ''' </summary>
    Private Shared Function Marker(name As String) As String
        Return Path.Combine(Temp, name)
    End Function

    ''' <summary>One launch of the program; returns the alert form it opened, if any.</summary>
    Private Shared Function Launch() As frmSendAlert
        Dim shown As frmSendAlert = Nothing
        ' RunUntilIdle closes every form once the message loop idles; the look callback keeps the
        ' alert form, if one was opened.
        RunUntilIdle(AddressOf modMain.main, Sub(f) shown = TryCast(f, frmSendAlert))
        Return shown
    End Function

    <Fact>
    Public Sub ALaunchWithNothingPendingRecordsAKeyPress()
        FreshConfig(Config)
        Assert.Null(Launch())
        ' A launch with nothing pending records one press in alert.cnt and raises no alert.
        Assert.Single(File.ReadAllLines(Marker("alert.cnt")))
        Assert.False(File.Exists(Marker("AlertRequest.mrk")))
    End Sub

    <Fact>
    Public Sub TheThirdPressWithinAMinuteRaisesAHelpAlert()
        FreshConfig(Config)
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' A culture with a decimal comma checks that the coordinates in the request are still
        ' written with a point.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")   ' a decimal comma
        Dim alert As frmSendAlert
        Try
            Launch()
            Launch()
            ' The third launch within a minute opens the alert; the first two only record presses.
            alert = Launch()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.Equal("Cancel Request, I am OK", alert.lnkAreYouOK.Text)
        Assert.StartsWith("&msgId=999&Company=Acme&Device=D1&User=Bob&GPSDateTime=", File.ReadAllText(Marker("AlertRequest.mrk")))
        Assert.EndsWith("&Lat=51.500000&Lng=-0.120000", File.ReadAllText(Marker("AlertRequest.mrk")))
    End Sub

    <Fact>
    Public Sub PressesOlderThanAMinuteStartTheCountAfresh()
        FreshConfig(Config)
        ' Two presses 61 seconds old fall outside the minute, so the count restarts and this
        ' launch leaves a single line.
        Dim old = Now.AddSeconds(-61).ToString()
        File.WriteAllText(Marker("alert.cnt"), old & vbLf & old & vbLf)
        Assert.Null(Launch())
        Assert.Single(File.ReadAllLines(Marker("alert.cnt")))
        Assert.False(File.Exists(Marker("AlertRequest.mrk")))
    End Sub

    <Fact>
    Public Sub AnUnacknowledgedAlertIsResumedUnchanged()
        FreshConfig(Config)
        ' A request already waiting in AlertRequest.mrk is resumed as it stands, not rebuilt.
        File.WriteAllText(Marker("AlertRequest.mrk"), "&msgId=999&Company=Earlier")
        Dim alert = Launch()
        Assert.Equal("&msgId=999&Company=Earlier", Field(alert, "_sMsg"))
        Assert.Equal("&msgId=999&Company=Earlier", File.ReadAllText(Marker("AlertRequest.mrk")))
    End Sub

    <Fact>
    Public Sub AFallMarkerRaisesAFallAlertOnce()
        FreshConfig(Config)
        File.WriteAllText(Marker("FallDetect.mrk"), "")
        Dim alert = Launch()
        Assert.Equal("Cancel Alert, I am OK", alert.lnkAreYouOK.Text)
        ' A fall alert opens in mode 2, and its marker is deleted so a later launch does not raise
        ' it again.
        Assert.Equal(2, Field(alert, "_iMode"))
        Assert.False(File.Exists(Marker("FallDetect.mrk")))
    End Sub

    <Fact>
    Public Sub UnansweredAlertSendsTheSmsAndPostsUntilAcknowledged()
        Using tracker As New TrackerStandIn
            FreshConfig(Config.Concat({"TRACKERSERVER:""" & tracker.Url & ""","}).ToArray())
            Dim outbox = Path.Combine(tracker.Folder, "outbox.txt")
            ' SMS_OUTBOX names the file where the sent SMS lands, so the test can read it.
            Environment.SetEnvironmentVariable("SMS_OUTBOX", outbox)
            Dim alert As New frmSendAlert
            alert.Show()
            alert.ShowHelpRequestMessage("&msgId=999&Company=Acme")
            ' The timers are stopped so the test drives each tick itself.
            alert.TimerOK.Enabled = False
            For i = 1 To 3
                Raise(alert, "TimerOK_Tick")
            Next
            alert.TimerRepeatSend.Enabled = False
            ' After three ticks the SMS request file holds the lone-worker number on its first
            ' line and the message with a maps link on its second.
            Dim sms = File.ReadAllLines(Marker("FallAlert.SMS"))
            Assert.Equal("07700900123", sms(0))
            Assert.Matches("^K-mobile user Bob requested help at \d\d/\d\d/\d{4} \d\d:\d\d:\d\d https://maps.google.com/maps\?q=51.500000,-0.120000&z=12&t=m$", sms(1))

            Assert.True(WaitFor(Function() CBool(Field(alert, "_bReadyToClose"))))
            Assert.Contains("/Tracker/kmobileAlert?&msgId=999&Company=Acme", tracker.Log)
            ' Once the tracker has logged the post, a repeat tick reports Route 2 Success.
            Raise(alert, "TimerRepeatSend_Tick")
            Assert.Equal("Route 2 Success", alert.lblWhite.Text)

            ' pelritoSMS.exe, started beside it, sends the file through the phone and deletes it
            Assert.True(WaitFor(Function() Not File.Exists(Marker("FallAlert.SMS"))))
            Assert.StartsWith("07700900123" & vbTab & "K-mobile user Bob requested help at ", File.ReadAllText(outbox))
            ' Two more ticks after the SMS file has gone show the request as processed.
            Raise(alert, "TimerOK_Tick")
            Raise(alert, "TimerOK_Tick")
            Assert.Equal("Your Email/SMS request has been processed", alert.lblHelp.Text)
            alert.Close()
        End Using
    End Sub

    <Fact>
    Public Sub WithoutALoneWorkerNumberNoSmsIsReportedSent()
        ' Without LONEWORKERNUM no SMS can be sent, and the unreachable tracker leaves the help
        ' request pending.
        FreshConfig("USERNAME:""Bob"",", "TRACKERSERVER:""http://127.0.0.1:1"",")   ' nothing listens there
        Dim alert As New frmSendAlert
        alert.Show()
        alert.ShowHelpRequestMessage("&msgId=999")
        alert.TimerOK.Enabled = False
        For i = 1 To 5
            Raise(alert, "TimerOK_Tick")
        Next
        alert.TimerRepeatSend.Enabled = False
        Assert.Equal("No Number Setup", alert.lblSMSSent.Text)
        Assert.Equal("Requesting Help...", alert.lblHelp.Text)
        alert.Close()
    End Sub

    <Fact>
    Public Sub OnlyTheAcknowledgementOfMessage999EndsTheReposting()
        FreshConfig(Config)
        Dim alert As New frmSendAlert
        alert.Show()
        ' Only an acknowledgement of msgId 999 stops the reposting; ACK:42 leaves it running.
        Raise(alert, "TrackerResponce", New obraNex.QueueChangedEventArgs With {.sStatus = "ACK:42"})
        Raise(alert, "TimerRepeatSend_Tick")
        Assert.NotEqual("Route 2 Success", alert.lblWhite.Text)
        Raise(alert, "TrackerResponce", New obraNex.QueueChangedEventArgs With {.sStatus = "ACK:999"})
        Raise(alert, "TimerRepeatSend_Tick")
        Assert.Equal("Route 2 Success", alert.lblWhite.Text)
        alert.Close()
    End Sub

    <Fact>
    Public Sub IAmOKClearsTheMarkersAndCloses()
        FreshConfig(Config)
        For Each m In {"alert.cnt", "AlertRequest.mrk", "FallAlert.SMS"}
            File.WriteAllText(Marker(m), "x")
        Next
        Dim alert As New frmSendAlert
        alert.Show()
        alert.ShowHelpRequestMessage("&msgId=999")
        Raise(alert, "lnkAreYouOK_Click_1")
        Assert.Empty(Directory.GetFiles(Temp))
        Assert.True(alert.IsDisposed)
    End Sub
End Class
