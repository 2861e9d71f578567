' 012 pelritoSMS: sends each queued .SMS file through the phone (the sms.dll stand-in).
Public Class SmsTests
    ''' <summary>
    ''' A queued message is the number on the first line and the text on the second, each ending in
    ''' a line feed.
    ''' </summary>
    Private Shared Function Queue(name As String, number As String, text As String) As String
        Dim f = Path.Combine(Temp, name)
        File.WriteAllText(f, number & vbLf & text & vbLf)
        Return f
    End Function

    Private Shared Function OpenSender() As NetCF.Form1
        Dim f As New NetCF.Form1
        f.Show()
        ' The start timer is stopped so each test drives sending by hand.
        f.TimerStart.Enabled = False
        Return f
    End Function

    <Fact>
    Public Sub SendsEachQueuedFileDeletesItAndClosesWhenEmpty()
        FreshConfig()
        Dim outbox = Path.Combine(Daldarix, "outbox.txt")
        ' Each send appends the number, a tab, the text and a line feed to the file named here.
        Environment.SetEnvironmentVariable("SMS_OUTBOX", outbox)
        Dim queued = Queue("FallAlert.SMS", "07700900123", "Help at the depot")
        Dim f = OpenSender()
        Raise(f, "btnSendNow_Click")
        Assert.Equal("Sent OK", f.btnSendNow.Text)
        Assert.False(File.Exists(queued))
        Assert.Equal("07700900123" & vbTab & "Help at the depot" & vbLf, File.ReadAllText(outbox))
        ' After a send the start timer is re-armed; with the queue empty, its tick reports All
        ' done and arms the exit timer, whose tick disposes the form.
        Assert.True(f.TimerStart.Enabled)
        Raise(f, "TimerStart_Tick")
        Assert.Equal("All done", f.btnSendNow.Text)
        Assert.True(f.TimerExit.Enabled)
        Raise(f, "TimerExit_Tick")
        Assert.True(f.IsDisposed)
    End Sub

    <Fact>
    Public Sub AFailedSendKeepsTheFileQueued()
        FreshConfig()
        ' A path into a missing folder makes the send fail, so the .SMS file stays and a retry is
        ' offered.
        Environment.SetEnvironmentVariable("SMS_OUTBOX", Path.Combine(Daldarix, "no such folder", "outbox.txt"))
        Dim queued = Queue("A.SMS", "0123", "text")
        Dim f = OpenSender()
        Raise(f, "TimerStart_Tick")
        Assert.Equal("Send Failed: retry?", f.btnSendNow.Text)
        Assert.True(File.Exists(queued))
        Raise(f, "btnCancel_Click")
        Assert.True(f.IsDisposed)
    End Sub
End Class
