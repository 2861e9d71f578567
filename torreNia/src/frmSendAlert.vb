' Runs the countdown and delivery of a help or fall alert. The caller picks the mode with
' ShowHelpRequestMessage or ShowFallDetectMessage, which store the query text and start TimerOK.
' On TimerOK's third tick, CreateSMSAlert hands an SMS file to pelritoSMS.exe and
' StartSendingEmail posts the message to the tracker server. TimerRepeatSend then reposts it every
' 100 ticks until an "ACK:999" reply sets _bReadyToClose. Later TimerOK ticks report which routes
' succeeded, and cancelling deletes the marker files and closes the form.
Imports obraNex
Imports velsaRia
Public Class frmSendAlert
    Dim _myTracker As Tracker
    Dim _bTrackingEnabled As Boolean = False
    ''' <summary>
    ''' Query string appended after "/Tracker/kmobileAlert?" on every post; set by the Show methods
    ''' before any send.
    ''' </summary>
    Dim _sMsg As String = ""
    Dim _sFallDetectMessage As String = ""
    ''' <summary>
    ''' TimerRepeatSend tick count from 0 to 100; it sizes the orange bar and triggers a repost at
    ''' 100.
    ''' </summary>
    Dim _iProgress As Integer = 0
    ''' <summary>
    ''' Set by TrackerResponce on acknowledgement and polled by TimerRepeatSend_Tick.
    ''' </summary>
    Dim _bReadyToClose As Boolean = False
    ''' <summary>
    ''' TimerOK tick count: 3 starts sending, and each tick above 4 checks what has been delivered.
    ''' </summary>
    Dim _iOKQuestionCount As Integer = 0
    ''' <summary>
    ''' 1 is a help request and 2 a fall detection; it picks the SMS wording and whether Fallen.wav
    ''' repeats.
    ''' </summary>
    Dim _iMode As Integer = 0
    Dim _bEmailSent As Boolean = False
    Dim _bSMSSent As Boolean = False

    ''' <summary>
    ''' Stops both timers first so no tick can resend during closing. It deletes alert.cnt and
    ''' AlertRequest.mrk so that main neither reopens this alert nor counts earlier presses on its
    ''' next run.
    ''' </summary>
    Private Sub CloseSendDown()
        Dim f As String = ""
        TimerRepeatSend.Enabled = False
        TimerOK.Enabled = False
        f = pelritoUtils.GetTempFolder + "\alert.cnt"
        pelritoUtils.DeleteFile(f)
        f = pelritoUtils.GetTempFolder + "\AlertRequest.mrk"
        pelritoUtils.DeleteFile(f)
        f = pelritoUtils.GetTempFolder + "\FallAlert.SMS"
        pelritoUtils.DeleteFile(f)
        Me.Close()
    End Sub

    ''' <summary>
    ''' QueueChanged handler. A status of "ACK:999" has length 7, so Substring(4) gives "999", which
    ''' plays a sound and flags success. Other codes are ignored, and any error, such as args of
    ''' another type, is shown in a message box.
    ''' </summary>
    Private Sub TrackerResponce(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim sVal As String = ""
        Try
            Dim args As QueueChangedEventArgs = e
            sVal = args.sStatus

            If sVal.StartsWith("ACK:") Then
                If sVal.Length > 5 Then
                    Dim sAck As String = sVal.Substring(4)
                    If sAck = "999" Then
                        pelritoUtils.PlaySoundFile("GoodGPS.WAV")
                        Me._bReadyToClose = True
                    End If
                End If
            End If

        Catch ex As Exception
            MessageBox.Show("Responce Err:" + sVal + Environment.NewLine + ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' The handler is attached only when TRACKERSERVER is set; otherwise no reply arrives and
    ''' reposting never stops by itself.
    ''' </summary>
    Private Sub initTracking()

        _myTracker = New Tracker

        Dim sServer As String
        sServer = pelritoUtils.GetConfigSetting("TRACKERSERVER")
        If sServer <> "" Then
            _bTrackingEnabled = True
            _myTracker.SetServer(sServer)
            AddHandler _myTracker.QueueChanged, AddressOf TrackerResponce
        End If

    End Sub
    ''' <summary>
    ''' Also writes the posted path to \temp\alert.txt as a record of the last send.
    ''' </summary>
    Private Sub SendNow()
        _myTracker.PostURL("/Tracker/kmobileAlert?" + _sMsg)
        pelritoUtils.WriteCompleteFile("\temp\alert.txt", "/Tracker/kmobileAlert?" + _sMsg)
    End Sub
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub
    ''' <summary>
    ''' Once acknowledged, stops reposting and sets _bEmailSent for TimerOK_Tick to report.
    ''' </summary>
    Private Sub TimerRepeatSend_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerRepeatSend.Tick
        _iProgress += 1

        If _bReadyToClose Then
            Me.TimerRepeatSend.Enabled = False
            Me.lblOrange.Visible = False
            Me.lblWhite.Text = "Route 2 Success"
            Me._bEmailSent = True
            Exit Sub
        End If

        ' At tick 25 the orange bar is a quarter of the white bar's width; the division gives a
        ' Double that is rounded on assignment.
        Me.lblOrange.Width = lblWhite.Width * _iProgress / 100

        If _iProgress = 100 Then
            _iProgress = 0
            SendNow()
        End If
    End Sub
    Private Sub AbortNowQuestion()
        Dim iResult As Integer = MessageBox.Show("Abort?", "k-mobile", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
        If iResult = Windows.Forms.DialogResult.Yes Then
        End If
    End Sub
    ''' <summary>
    ''' Counts consecutive taps in the top eighth of the app area, and any tap lower down resets the
    ''' count. The fourth tap in a row, and each one after it, asks about aborting.
    ''' </summary>
    Private Sub frmSendAlert_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        Static iCount As Integer = 0

        If e.Y < pelritoUtils.GetAppArea(True) / 8 Then
            iCount += 1
        Else
            iCount = 0
        End If

        If iCount > 3 Then
            AbortNowQuestion()
        End If

    End Sub

    Private Sub frmSendAlert_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
    End Sub

    Private Sub lnkAbort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        AbortNowQuestion()
    End Sub

    Private Sub lnkAreYouOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' LASTLATLNG holds "lat,lng". The invariant culture keeps a decimal point, so "51.5,-0.12"
    ''' becomes q=51.500000,-0.120000.
    ''' </summary>
    Private Function CreateGoogleMapLink() As String
        Dim Latitude As Double
        Dim Longitude As Double
        Dim sLink As String = ""
        Dim sLastLatLng As String = pelritoUtils.GetConfigSetting("LASTLATLNG")
        Latitude = pelritoUtils.getCSVFieldN(0, sLastLatLng, ",")
        Longitude = pelritoUtils.getCSVFieldN(1, sLastLatLng, ",")


        sLink = "https://maps.google.com/maps?" _
        & "q=" & Latitude.ToString("0.000000", Globalization.CultureInfo.InvariantCulture) _
        & "," _
        & Longitude.ToString("0.000000", Globalization.CultureInfo.InvariantCulture) _
        & "&z=12&t=m"

        Return sLink
    End Function

    ''' <summary>
    ''' Without LONEWORKERNUM nothing is written. Otherwise the file holds the number on line one
    ''' and the message plus map link on line two, and with mode 0 only the link.
    ''' </summary>
    Private Sub CreateSMSAlert()
        Dim sLoneWorkerNumber As String
        Dim sLink As String
        Dim sMsg As String
        Dim sFile As String
        sLoneWorkerNumber = pelritoUtils.GetConfigSetting("LONEWORKERNUM")
        If sLoneWorkerNumber = "" Then
            Me.lblSMSSent.Text = "No Number Setup"
            Me.lblSMSSent.Visible = True
            Exit Sub
        End If

        sMsg = ""
        If _iMode = 1 Then
            sMsg = "K-mobile user " + pelritoUtils.GetConfigSetting("USERNAME") + " requested help at " + pelritoUtils.StandardDate(Now, True)
        End If

        If _iMode = 2 Then
            sMsg = "K-mobile user " + pelritoUtils.GetConfigSetting("USERNAME") + " fall detected at " + pelritoUtils.StandardDate(Now, True)
        End If

        sLink = CreateGoogleMapLink()

        sFile = pelritoUtils.GetTempFolder + "\FallAlert.SMS"
        pelritoUtils.WriteCompleteFile(sFile, sLoneWorkerNumber & Environment.NewLine _
        & sMsg & " " & sLink)
        pelritoUtils.StartNewApp(pelritoUtils.getAppPath + "\pelritoSMS.exe", "", True, False, False)

    End Sub

    ''' <summary>
    ''' Ticks 1 and 2 give the user time to cancel. Tick 3 sends by both routes.
    ''' </summary>
    Private Sub TimerOK_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerOK.Tick
        Me._iOKQuestionCount += 1

        If _iOKQuestionCount = 3 Then
            Me.lblHelp.Text = "Requesting Help..."
            CreateSMSAlert()
            StartSendingEmail()
        ElseIf _iOKQuestionCount > 4 Then

            ' SMS counts as sent only when a number is configured and the file it wrote no longer
            ' exists.
            If System.IO.File.Exists(pelritoUtils.GetTempFolder + "\FallAlert.SMS") Or pelritoUtils.GetConfigSetting("LONEWORKERNUM") = "" Then
                'SMS not sent (or, without a number, never written)
            Else
                _bSMSSent = True
                Me.lblSMSSent.Visible = True

            End If

            Dim sText As String = ""
            If _bEmailSent Then sText += "Email/"
            If _bSMSSent Then sText += "SMS"

            If sText <> "" Then
                ' With only email, Trim drops the trailing slash, so "Email/" becomes "Email";
                ' with both routes the text is "Email/SMS".
                Me.lblHelp.Text = "Your " + sText.Trim("/"c) + " request has been processed"
                Me.lnkAreYouOK.Text = "OK"
            End If

        End If

        ' In fall mode the alarm repeats on every tick until a route is reported sent.
        If _iMode = 2 And _bEmailSent = False And _bSMSSent = False Then
            pelritoUtils.PlaySoundFile("Fallen.wav")
        End If

    End Sub

    Private Sub CancelAlert()
        _iOKQuestionCount = 0
        Me.CloseSendDown()

    End Sub
    Private Sub lnkAreYouOK_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkAreYouOK.Click
        Me.CancelAlert()
    End Sub
    ''' <summary>
    ''' Posts once immediately, so the first send does not wait for 100 repeat ticks.
    ''' </summary>
    Public Sub StartSendingEmail()
        Me.lblOrange.Location = Me.lblWhite.Location
        Me.lblOrange.Visible = True
        Me.lblWhite.Visible = True
        Me.TimerRepeatSend.Enabled = True
        initTracking()
        SendNow()
    End Sub

    ''' <summary>
    ''' TimerOK is enabled last so its first tick sees the stored message and mode.
    ''' </summary>
    Public Sub ShowFallDetectMessage(ByVal sFallDetectMessage As String)
        Me.lblHelp.Text = "Do you require assistance ?"
        Me.lnkAreYouOK.Text = "Cancel Alert, I am OK"
        Me.PanelAreYouOK.Dock = DockStyle.Fill
        Me.PanelAreYouOK.Visible = True
        Me.PanelAreYouOK.BringToFront()
        pelritoUtils.pauseForSecs(0.1)
        pelritoUtils.PlaySoundFile("Fallen.wav")

        _sMsg = sFallDetectMessage
        _iMode = 2
        Me.TimerOK.Enabled = True

    End Sub

    Public Sub ShowHelpRequestMessage(ByVal sRequestMessage As String)

        Me.lblHelp.Text = "Do you require assistance ?"
        Me.lnkAreYouOK.Text = "Cancel Request, I am OK"

        Me.PanelAreYouOK.Dock = DockStyle.Fill
        Me.PanelAreYouOK.Visible = True
        Me.PanelAreYouOK.BringToFront()

        pelritoUtils.pauseForSecs(0.1)

        _sMsg = sRequestMessage
        _iMode = 1
        Me.TimerOK.Enabled = True

    End Sub

    Private Sub lnkAbort_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkAbort.Click

    End Sub
End Class
