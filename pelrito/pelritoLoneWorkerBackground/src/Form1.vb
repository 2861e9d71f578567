''' <summary>
''' Runs a lone-worker check-in loop: a correct PIN on the start keypad marks tracking active in
''' config and hides the form, then a timer counts ticks, brings back a PIN keypad after
''' TicksBetweenCheck ticks and queues a failure message if no correct PIN arrives within six more
''' ticks. Every keypad result comes back through mySIP's completion event, which routes on the
''' label shown (Start, End or a check-in). Each status change is written as a message file in a
''' cache folder. A file in the temp folder can ask for the End keypad on any tick.
''' </summary>
Public Class Form1

#Region " Windows Form Designer generated code "
    ''' <summary>
    ''' Check-in countdown, with -1 meaning stopped. GoToSleep sets it to 0, and each tick adds one.
    ''' At TicksBetweenCheck it goes back to -1 and the PIN keypad is shown.
    ''' </summary>
    Private _iTicktoReshow As Integer = -1
    ''' <summary>
    ''' Counts ticks since the last GoToSleep. It is not reset when the keypad reappears, so it
    ''' keeps running past the check-in point toward the failure threshold.
    ''' </summary>
    Private _iTickSinceGoodEntry As Integer = -1
    Private _iErrCount As Integer = 0
    ''' <summary>
    ''' Activated can fire many times, so this flag limits the startup choice to the first
    ''' activation.
    ''' </summary>
    Private bFirstTime As Boolean = True
    Private TicksBetweenCheck As Integer = 60
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call
    End Sub

    Public Shared Sub Main()
        Application.Run(My.Forms.Form1)
    End Sub

#End Region
    Private Function GetAppPath() As String
        Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName)
    End Function
    Private Sub StartNewApp(ByVal strEXE As String)
        Dim procinfo2 As New ProcessStartInfo()
        procinfo2.FileName = strEXE
        procinfo2.Arguments = ""

        Try
            Dim procExp2 As Process = Process.Start(procinfo2)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Below one second this only pumps pending messages once. Otherwise it spins and pumps
    ''' messages until the elapsed wall-clock time reaches dSecs.
    ''' </summary>
    Public Shared Sub pauseForSecs(ByVal dSecs As Double)
        If dSecs < 1 Then
            System.Windows.Forms.Application.DoEvents()
            Exit Sub
        End If
        Dim dtStart As DateTime = DateTime.Now
        Dim dtNow As DateTime
        Dim tsTimefromStart As TimeSpan
        Do
            System.Windows.Forms.Application.DoEvents()
            dtNow = DateTime.Now
            tsTimefromStart = dtNow.Subtract(dtStart)
        Loop Until tsTimefromStart.TotalSeconds >= dSecs
    End Sub
    Private Sub Form1_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        ' When LONEWORKER is already "Active", tracking resumes without asking for a PIN.
        ' Otherwise the start keypad fills the form.
        If bFirstTime Then
            bFirstTime = False
            If pelritoUtils.GetConfigSetting("LONEWORKER") = "Active" Then
                GoToSleep()
            Else
                Me.mySIP.Visible = True
                Me.mySIP.Top = 0
                Me.mySIP.Height = Me.Height
                Me.mySIP.BringToFront()
                Me.mySIP.ShowNumeric("Start Lone Worker", "", "", 4, 0, "", "")
            End If
        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.mySIP.Dock = DockStyle.Fill
    End Sub

    Private Sub picSplash_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
    Private Sub ShowLoneWorkerSIP()
        Me.Show()
        Me.TopMost = True
        Me.mySIP.Visible = True
        Me.mySIP.ShowNumeric("Pin", "", "", 4, 0, "", "")
        ' Hiding Cancel and Next leaves PIN entry as the only way to complete the check-in keypad.
        Me.mySIP.mButtonCancel.Visible = False
        Me.mySIP.mButtonNext.Visible = False
        Me.mySIP.SendToBack()
    End Sub
    Private Sub lnkSIP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkSIP.Click
        Me.mySIP.Visible = True
        Me.mySIP.ShowNumeric("Start Lone Worker", "", "", 4, 0, "", "")

    End Sub

    Private Sub mySIP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mySIP.Click

    End Sub
    Private Sub WeHaveAProblem()
        QueueMessage("FAILED to complete a Lone Worker response at " + pelritoUtils.StandardDate(DateTime.Now(), True))
    End Sub
    Private Function CorrectPIN() As String
        ' LONEWORKERPIN in K-Config sets the PIN; without it the PIN is 1234.
        Dim sPIN As String = pelritoUtils.GetConfigSetting("LONEWORKERPIN")
        If sPIN = "" Then sPIN = "1234"
        Return sPIN
    End Function
    Private Sub mySIP_eSIPcomplete(ByVal bAccepted As Boolean, ByVal sField As String, ByVal sNewValue As String, ByVal bAdvance As Boolean) Handles mySIP.eSIPcomplete
        Me.mySIP.Visible = False
        ' Routes on the label given to ShowNumeric: "Start Lone Worker", "End Lone Worker", or
        ' "Pin" for a check-in, which falls to the Else branch.
        If sField.StartsWith("Start") Then
            If sNewValue = CorrectPIN() Then ' starting the worker
                QueueMessage("STARTED Lone Worker tracking at " + pelritoUtils.StandardDate(DateTime.Now(), True))
                pelritoUtils.SetConfigSetting("LONEWORKER", "Active")
                GoToSleep()
            Else
                ' A wrong start PIN closes the form and leaves LONEWORKER unchanged.
                Me.Close()
            End If
        ElseIf sField.StartsWith("End") Then
            If sNewValue = CorrectPIN() Then ' stopping the worker
                QueueMessage("ENDED Lone Worker tracking at " + pelritoUtils.StandardDate(DateTime.Now(), True))
                pelritoUtils.SetConfigSetting("LONEWORKER", "On - Suspended")
                Me.Close()
            Else
                ' A wrong PIN at end leaves tracking running and its counters untouched; a check-in
                ' that is already due is asked for again.
                If _iTicktoReshow = -1 Then
                    ShowLoneWorkerSIP()
                Else
                    Me.TopMost = False
                    Me.Hide()
                End If
            End If
        Else
            ' A wrong check-in PIN shows the keypad again without touching either counter, so the
            ' failure count keeps running.
            If sNewValue = CorrectPIN() Then ' checking worker
                QueueMessage("Checked in successfully at " + pelritoUtils.StandardDate(DateTime.Now(), True))
                GoToSleep()
            Else
                ShowLoneWorkerSIP()
            End If
        End If

    End Sub

    Private Sub lnkClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkClose.Click
        Me.Close()
    End Sub
    Private Sub GoToSleep()
        Me.TopMost = False
        Me.Hide()
        ' Resets both counters. With TicksBetweenCheck at 60, the keypad returns on tick 60 and
        ' the failure message is queued on tick 66 unless a correct PIN calls this again first.
        _iTicktoReshow = 0
        _iTickSinceGoodEntry = 0
        Me.TimerReShow.Enabled = True
    End Sub

    Private Sub lnkHide_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkHide.Click
        GoToSleep()
    End Sub
    Private Sub QueueMessage(ByVal sMSG As String)
        Dim sRecipient As String = pelritoUtils.GetConfigSetting("LONEWORKERRECIPIENT")
        If sRecipient = "" Then
            sRecipient = "lone.worker@mail.example"
        End If
        ' The ID takes only the leading 11 digits of the tick count, so it is coarser than one
        ' tick. It also names the cache file.
        Dim sMsgID As String = "P" + DateTime.Now().Ticks.ToString.Substring(0, 11)
        Dim sTitle As String = "K-Mobile Lone Worker Message"
        Dim sBody As String = pelritoUtils.GetConfigSetting("USERNAME") + " " + sMSG
        ' Values are concatenated as they are into &name=value pairs, with the user name placed in
        ' front of the body text.
        Dim sPacket As String = "&msgId=" + sMsgID + "&sRecipient=" + sRecipient + "&sTitle=" + sTitle + "&sBody=" + sBody
        Dim sFullFilename As String = pelritoUtils.GetMyDaldarixFolder() + "\Cache\" + sMsgID + ".msg"
        pelritoUtils.WriteCompleteFile(sFullFilename, sPacket)
    End Sub
    Private Sub CheckForInstruction()
        Dim sFileName As String = pelritoUtils.GetTempFolder() + "\LoneWorker.txt"
        ' Whatever the file holds, it is deleted after reading, so any content other than
        ' "Disable" is discarded.
        If Not IO.File.Exists(sFileName) Then Exit Sub
        Dim sInstruction As String = pelritoUtils.ReadCompleteFile(sFileName)
        If sInstruction = "Disable" Then
            Me.Show()
            Me.TopMost = True
            Me.mySIP.Visible = True
            Me.mySIP.ShowNumeric("End Lone Worker", "", "", 4, 0, "", "")

        End If
        pelritoUtils.DeleteFile(sFileName)
    End Sub

    Private Sub TimerReShow_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerReShow.Tick
        ' Beeps on every tick while the timer runs.
        Beep()
        If _iTicktoReshow > -1 Then
            _iTicktoReshow += 1
        End If
        If _iTickSinceGoodEntry > -1 Then
            _iTickSinceGoodEntry += 1
        End If
        ' This is an equality test and the counter then drops to -1, so the keypad is raised once
        ' per sleep.
        If _iTicktoReshow = TicksBetweenCheck Then
            _iTicktoReshow = -1
            ShowLoneWorkerSIP()
        End If
        ' This also uses equality, so the failure message is queued once. After that the counter
        ' keeps climbing until GoToSleep resets it.
        If _iTickSinceGoodEntry = (TicksBetweenCheck + 6) Then
            WeHaveAProblem()
        End If
        ' The instruction file is polled only from this handler, so it is checked only after the
        ' timer has been enabled by GoToSleep.
        CheckForInstruction()

    End Sub

    Private Sub lnkend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkend.Click
        Me.mySIP.Visible = True
        Me.mySIP.ShowNumeric("End Lone Worker", "", "", 4, 0, "", "")
    End Sub
End Class
