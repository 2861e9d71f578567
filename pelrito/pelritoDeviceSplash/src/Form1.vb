Imports obraNex

''' <summary>
''' Shows a startup splash that decides when the main mobile client may be launched. Load reads
''' config settings, fills the company, device and user labels and enables TimerStart. That tick
''' handles any pending power-down request and starts the alert and shock-sensor helpers. It then
''' sets _bOKToStartMainApp at once, or with managed GPRS only after TimerPreventAppStart fires. A
''' tap on the splash then closes the form, asks for a PIN through the mySIP panel, or calls
''' StartMainApp, which arms TimerExit to close the form after a countdown. mySIP.Tag records which
''' question is open, so eSIPcomplete knows which setting to store.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Number of TimerExit ticks before the form closes; at 8 the form closes on the eighth tick
    ''' after TimerExit is enabled.
    ''' </summary>
    Private _iCountDown As Integer = 8
    Private _bMainAppStarted As Boolean = False
    Private _bManagedGPRS As Boolean = False
    Private _bOKToStartMainApp As Boolean = False
    Private _bAllowUserEdit As Boolean = True
    Private _myTracker As Tracker
    ''' <summary>
    ''' Starts at 12, above the threshold of 10 in timerResetCheck_Tick, so the first tick (12 + 1 =
    ''' 13) checks for messages at once instead of waiting ten ticks.
    ''' </summary>
    Private _iTimeSinceMsgCheck As Integer = 12

    ''' <summary>
    ''' Waits while still pumping messages so the UI stays responsive. Any value under 1 only pumps
    ''' once and returns, so 0.5 does not wait at all; 1.1 loops until at least 1.1 seconds have
    ''' passed.
    ''' </summary>
    Public Shared Sub pauseForSecs(ByVal dSecs As Double)

        If dSecs < 1 Then Application.DoEvents() : Exit Sub
        Dim t1 As New DateTime
        Dim t2 As New DateTime
        Dim ts As TimeSpan
        t1 = DateTime.Now
        Do
            Application.DoEvents()
            t2 = DateTime.Now
            ts = t2.Subtract(t1)
        Loop Until ts.TotalSeconds >= dSecs
    End Sub


    ''' <summary>
    ''' The config is replaced only when it is shorter than 370 bytes and the backup is longer than
    ''' 370 bytes; a backup of exactly 370 bytes is not copied.
    ''' </summary>
    Public Shared Sub RestoreLostConfig()
        Dim sSourceFile As String
        Dim sTargetFile As String = pelritoUtils.GetMyDaldarixFolder() & "\K-Config.txt"
        sSourceFile = pelritoUtils.GetTempFolder() & "\K-ConfigBackup.txt"
        Dim iLen As Long = pelritoUtils.GetFileLength(sTargetFile)
        If iLen < 370 Then
            'K-Config has been damaged
            Dim iBackupLen As Long = pelritoUtils.GetFileLength(sSourceFile)
            If iBackupLen > 370 Then
                MessageBox.Show("Restoring Config")
                pelritoUtils.CopyFile(sSourceFile, sTargetFile)
            End If
        End If
    End Sub
    ''' <summary>
    ''' The backup restore runs before the existence check, so the install default is copied only
    ''' when there is no config and no restore took place.
    ''' </summary>
    Private Sub RunPostInstall()
        RestoreLostConfig()
        Dim sConfigFile As String = pelritoUtils.GetMyDaldarixFolder() & "\K-Config.txt"
        If System.IO.File.Exists(sConfigFile) = False Then
            'KMOBILE HAS JUST BEEN INSTALLED : ENSURE ALL DEFAULTS ARE IN PLACE
            pelritoUtils.CopyFile(pelritoUtils.getAppPath() & "\install\k-config.txt", sConfigFile)
        End If
    End Sub
    ''' <summary>
    ''' Runs only on the device. The marker is copied from the storage card to the root only when it
    ''' is not already at the root and exists on the card.
    ''' </summary>
    Private Sub CheckForStorageCardRestore()
        If pelritoUtils.isPC() Then Exit Sub
        Dim sTargetFile As String
        Dim sSourceFile As String

        sTargetFile = "\RunFromSD.mrk"
        If System.IO.File.Exists(sTargetFile) Then Exit Sub
        sSourceFile = "\Storage Card" & sTargetFile
        If System.IO.File.Exists(sSourceFile) = False Then Exit Sub
        pelritoUtils.CopyFile(sSourceFile, sTargetFile)

    End Sub
    ''' <summary>
    ''' Only the exact text "False" turns user editing off; an empty or any other value leaves it
    ''' on. For one company value an unset setting is first written back as "False" so it persists.
    ''' </summary>
    Private Sub SetDefaults()
        Dim sAllowEdit As String
        Dim sCompany As String
        sCompany = pelritoUtils.GetConfigSetting("COMPANY").ToUpper
        sAllowEdit = pelritoUtils.GetConfigSetting("ALLOWUSEREDIT")
        If sAllowEdit = "" Then
            If sCompany = "FORESTSERVICE" Then
                sAllowEdit = "False"
                pelritoUtils.SetConfigSetting("ALLOWUSEREDIT", sAllowEdit)
            End If
        End If
        If sAllowEdit = "False" Then
            _bAllowUserEdit = False
        End If
        
    End Sub
    Private Function GetMessagesFileName() As String
        Return pelritoUtils.GetTempFolder() & "\NewMessages.txt"
    End Function
    ''' <summary>
    ''' Every reply except exactly "No Msgs" is appended to the messages file, and a reply
    ''' containing the wipe marker also triggers WipeKmobileData.
    ''' </summary>
    Private Sub ProcessIncomingMessages(ByVal sMSG As String)
        Dim sFileName As String = GetMessagesFileName()
        If sMSG <> "No Msgs" Then
            pelritoUtils.AppendToFile(sFileName, sMSG)
            
        End If
        If sMSG.Contains("WIPEME") Then
            pelritoUtils.WipeKmobileData()
        End If

    End Sub
    ''' <summary>
    ''' A status must start with "ACK:", be longer than 10 characters and, after those four
    ''' characters, begin with "+++". For "ACK:+++hello" (12 characters) the text "hello" is passed
    ''' on. An event argument of another type fails the assignment and is reported by the Catch.
    ''' </summary>
    Private Sub TrackerResponce(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim myeventargs As obraNex.QueueChangedEventArgs
            myeventargs = e
            If myeventargs.sStatus.StartsWith("ACK:") Then
                If myeventargs.sStatus.Length > 10 Then
                    Beep()
                    Dim sMessage As String = myeventargs.sStatus.Substring(4)
                    If sMessage.StartsWith("+++") Then
                        ProcessIncomingMessages(sMessage.Substring(3))
                    End If

                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Responce Err:" & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Requires _myTracker to exist; timerResetCheck_Tick creates it first. Company and user are
    ''' escaped so that spaces or ampersands cannot split the query, and the reply comes back
    ''' through TrackerResponce.
    ''' </summary>
    Private Sub CheckServerForMessages()
        Dim sPostString As String
        Dim sCompany As String = pelritoUtils.GetConfigSetting("COMPANY")
        Dim sUser As String = pelritoUtils.GetConfigSetting("USERNAME")
        sPostString = "sCompany=" & Uri.EscapeDataString(sCompany) & "&sUser=" & Uri.EscapeDataString(sUser)
        lblMsgCheck.Text = "C:" & DateTime.Now.Second
        _myTracker.PostURL("/Tracker/kmobileCheckForMsgs?" & sPostString)
    End Sub
    ''' <summary>
    ''' The handler is attached once, when the tracker is created, so replies reach TrackerResponce.
    ''' </summary>
    Private Sub initTracking()
        _myTracker = New Tracker
        Dim sServer As String = pelritoUtils.GetConfigSetting("TRACKERSERVER")
        _myTracker.SetServer(sServer)
        AddHandler _myTracker.QueueChanged, AddressOf TrackerResponce
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The storage-card marker and edit defaults are settled before the rest of Load reads
        ' config settings.
        CheckForStorageCardRestore()
        SetDefaults()

        picSplash.Dock = DockStyle.Fill

        Dim sSplashImage As String = pelritoUtils.getAppPath() & "\StartupSplash.jpg"
        If pelritoUtils.isLandscape() Then sSplashImage = pelritoUtils.getAppPath() & "\StartupSplashLS.jpg"
        ' On screens 320 pixels wide or narrower the splash is stretched to fit.
        If Me.Width <= 320 Then picSplash.SizeMode = PictureBoxSizeMode.StretchImage
        If pelritoUtils.isPC() Then
            Dim clr As Color
            clr = Color.White
            If pelritoUtils.isELTARELMobile() Then clr = Color.Black
            mylnkCompany.BackColor = clr
            mylnkDevID.BackColor = clr
            mylblUser.BackColor = clr
            picSplash.SizeMode = PictureBoxSizeMode.StretchImage
        End If

        ' Runs before the settings below are read, so a restored or freshly installed config
        ' supplies the label values.
        RunPostInstall()
        If System.IO.File.Exists(sSplashImage) = True Then
            Me.picSplash.Image = New Bitmap(sSplashImage)
        End If
        If pelritoUtils.GetConfigSetting("LONEWORKER") = "Active" Then
            Dim sTargetFile As String = pelritoUtils.getAppPath() & "\pelritoLoneWorkerBackground.exe"
            If System.IO.File.Exists(sTargetFile) = False Then
                MessageBox.Show("Background Worker not found")
                ' Returning here skips everything below, including the label texts and enabling
                ' TimerStart.
                Exit Sub
            End If
            pelritoUtils.StartNewApp(sTargetFile, "", True, False, False)
        End If

        mylnkCompany.SetText(pelritoUtils.GetConfigSetting("COMPANY"))
        If mylnkCompany.GetText = "" Then
            mylnkCompany.SetText("<Company>")
        End If

        mylnkDevID.SetText(pelritoUtils.GetConfigSetting("DEVICE"))
        If mylnkDevID.GetText = "" Then
            mylnkDevID.SetText("<DeviceID>")
        End If

        mylblUser.SetText(pelritoUtils.GetConfigSetting("USERNAME"))
        If mylblUser.GetText = "" Then
            mylblUser.SetText("<UserName>")
        End If

        pelritoUtils.DeleteFile("\Temp\Validated.txt")
        ' Places the focus box 10 pixels past the right edge so it can take focus without being
        ' seen.
        Me.txtFocus.Left = Me.Width + 10

        If pelritoUtils.GetConfigSetting("MANAGEDGPRS") = "True" Then
            _bManagedGPRS = True
        End If

        If pelritoUtils.GetConfigSetting("MANAGEDWIPE") = "True" Then
            Me.timerResetCheck.Enabled = True
        End If

        Me.TimerStart.Enabled = True


    End Sub
    ''' <summary>
    ''' Both the alert marker and the alert program must exist. Starting it also arms TimerExit, so
    ''' the splash closes after the countdown without the main client.
    ''' </summary>
    Private Sub CheckForAlert()
        Dim sTargetFile As String
        sTargetFile = pelritoUtils.GetMyDaldarixFolder() & "\Cache\alert.act"
        If System.IO.File.Exists(sTargetFile) = False Then Exit Sub
        sTargetFile = pelritoUtils.getAppPath() & "\torreNia.exe"
        If System.IO.File.Exists(sTargetFile) = False Then Exit Sub
        pelritoUtils.StartNewApp(sTargetFile, "", False, False, False)
        Me.TimerExit.Enabled = True

    End Sub
    ''' <summary>
    ''' The sensor starts only when FALLDETECT is exactly "True" and its program exists.
    ''' </summary>
    Private Sub StartShockSensor()
        If pelritoUtils.GetConfigSetting("FALLDETECT") <> "True" Then Exit Sub
        Dim sTargetFile As String = pelritoUtils.getAppPath() & "\pelritoShockSensor.exe"
        If System.IO.File.Exists(sTargetFile) = False Then Exit Sub
        pelritoUtils.StartNewApp(sTargetFile, "", True, False, False)

    End Sub
    ''' <summary>
    ''' The two guards make this run at most once and only after a timer has allowed it. With
    ''' managed GPRS the radio is powered back on (1) here, since TimerStart powered it off (0).
    ''' </summary>
    Private Sub StartMainApp()
        If _bOKToStartMainApp = False Then Exit Sub
        If _bMainAppStarted = True Then Exit Sub
        _bMainAppStarted = True

        If Me._bManagedGPRS = True Then
            pelritoUtils.PowerGPRS(1)
        End If
        Dim sTargetFile As String = pelritoUtils.getAppPath() & "\k-mobile.exe"
        If System.IO.File.Exists(sTargetFile) = True Then
            pelritoUtils.StartNewApp(sTargetFile, "", False, False, False)
        End If
        If pelritoUtils.isELTARELMobile() Then
            lblStarting.Text = "Starting " & pelritoUtils.GetAppName() & "..."
        End If
        mylblUser.Visible = False
        lblStarting.Visible = True
        Me.TimerExit.Enabled = True


    End Sub
    Private Sub picSplash_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picSplash.MouseDown
        If _bMainAppStarted Then Exit Sub
        If _bOKToStartMainApp = False Then Exit Sub
        ' A tap in the top band to the right of the first quarter closes the form: on a 240 x 320
        ' screen that is X above 60 and Y below 80.
        If e.X > Me.Width / 4 Then
            If e.Y < Me.Height / 4 Then
                Me.Close()
                Exit Sub
            End If
        End If

        ' When login is required, StartMainApp is reached only through eSIPcomplete after a
        ' correct PIN.
        If pelritoUtils.GetConfigSetting("LOGIN").Contains("Required") Then
            StartSipEntry("PIN", "PIN(" & Me.mylblUser.GetText() & ")", "", "")
            Exit Sub
        End If
        StartMainApp()

    End Sub

    Private Sub picSplash_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picSplash.Click

    End Sub

    Private Sub TimerExit_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerExit.Tick
        ' The form stays open until the countdown reaches zero, then the timer stops and the form
        ' closes.
        _iCountDown = _iCountDown - 1
        If _iCountDown > 0 Then Exit Sub
        TimerExit.Enabled = False
        Close()

    End Sub


    ''' <summary>
    ''' The device ID can only be entered while the placeholder (text starting with "&lt;") is
    ''' shown.
    ''' </summary>
    Private Sub lnkDevID_Click() Handles mylnkDevID.eMyClick
        If mylnkDevID.GetText().StartsWith("<") = False Then Exit Sub
        StartSipEntry("DEVID", "Device ID", "", "")
    End Sub
    ''' <summary>
    ''' The panel covers the whole form. Input limits are 4 digits for the PIN, 8 characters for the
    ''' device ID, 32 for other text and 99 for the list.
    ''' </summary>
    Private Sub StartSipEntry(ByVal sQuestion As String, ByVal sPrompt As String, ByVal sDefault As String, Optional ByVal sList As String = "")
        mySIP.Top = 0
        mySIP.Left = 0
        mySIP.Width = Me.Width
        mySIP.Height = Me.Height
        mySIP.Visible = True
        mySIP.BringToFront()
        mySIP.Tag = sQuestion : ' Legacy !!!
        Select Case sQuestion
            Case "PIN"
                mySIP.ShowNumeric(sPrompt, "", "", 4, 0, "", "")
            Case "DEVID"
                mySIP.ShowText(sPrompt, "", "", 8)
            Case "SELECTUSER"
                mySIP.ShowList(sPrompt, sDefault, "", sList, "", 99)
            Case Else
                mySIP.ShowText(sPrompt, sDefault, "", 32)
        End Select
    End Sub
    ''' <summary>
    ''' Editing is skipped when the user label matches the device ID label. With no valid-user list
    ''' (empty or "NA") a free-text name is asked for; otherwise the user picks from the list.
    ''' </summary>
    Private Sub EditUser()
        If mylblUser.GetText() = mylnkDevID.GetText() Then Exit Sub
        Dim sValidUsers As String = pelritoUtils.GetConfigSetting("VALIDUSERS")
        If sValidUsers = "" Or sValidUsers = "NA" Then
            StartSipEntry("USER", "Change UserName", mylblUser.GetText(), "")
        Else
            StartSipEntry("SELECTUSER", "Change UserName", mylblUser.GetText(), sValidUsers)
        End If
    End Sub
    Private Sub lnkUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub mySIP_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub mySIP_Click_1(ByVal sender As Object, ByVal e As System.EventArgs) Handles mySIP.Click

    End Sub
    ''' <summary>
    ''' The PIN is checked against one generated from the shown company and user texts. On a match a
    ''' timestamp is written to Validated.txt, which Load deletes at every start.
    ''' </summary>
    Private Function isPINok(ByVal sEnteredPIN As String)
        If sEnteredPIN = pelritoUtils.GeneratePIN(mylnkCompany.GetText(), mylblUser.GetText()) Then
            pelritoUtils.WriteCompleteFile("\Temp\Validated.txt", pelritoUtils.StandardDate(DateTime.Now, True))
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' A rejected entry changes nothing and only hides the panel; an accepted one is routed by the
    ''' question stored in Tag.
    ''' </summary>
    Private Sub mySIP_eSIPcomplete(ByVal bAccepted As Boolean, ByVal sField As String, ByVal sNewValue As String, ByVal bAdvance As Boolean) Handles mySIP.eSIPcomplete
        If bAccepted = True Then
            If mySIP.Tag = "USER" Or mySIP.Tag = "SELECTUSER" Then
                mylblUser.SetText(sNewValue)
                pelritoUtils.SetConfigSetting("USERNAME", sNewValue)
            ElseIf mySIP.Tag = "PIN" Then
                If isPINok(sNewValue) Then
                    StartMainApp()
                End If
            ElseIf mySIP.Tag = "DEVID" Then
                mylnkDevID.SetText(sNewValue)
                pelritoUtils.SetConfigSetting("DEVICE", sNewValue)
            ElseIf mySIP.Tag = "COMPANY" Then
                mylnkCompany.SetText(sNewValue)
                pelritoUtils.SetConfigSetting("COMPANY", sNewValue)
            End If

        End If
        mySIP.Visible = False
    End Sub

    Private Sub lnkCompany_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)


    End Sub
    ''' <summary>
    ''' The marker is read and deleted before acting, so each request is handled once. "REBOOT" runs
    ''' the power program with that argument; any other content picks a shutdown program by device
    ''' model.
    ''' </summary>
    Private Function CheckForPowerDown() As Boolean
        Dim sTargetFile As String = pelritoUtils.GetTempFolder() & "\PowerDown.mrk"
        If System.IO.File.Exists(sTargetFile) = False Then Return False 'No Shutdown request
        
        Dim sAction As String = pelritoUtils.ReadCompleteFile(sTargetFile)
        pelritoUtils.DeleteFile(sTargetFile)

        If sAction = "REBOOT" Then
            pelritoUtils.StartNewApp(pelritoUtils.getAppPath() & "\pelritoPower.exe", "REBOOT", True, False, False)
            Return True
        End If
        Dim sDeviceModel As String = pelritoUtilsMobile.GetDeviceModel
        If sDeviceModel.Contains("Juno") Or sDeviceModel.Contains("T41") Then
            pelritoUtils.StartNewApp(pelritoUtils.getAppPath() & "\T41_Shutdown.exe", "", True, False, False)
        Else
            pelritoUtils.StartNewApp(pelritoUtils.getAppPath() & "\pelritoPower.exe", "", True, False, False)
        End If
        Return True


    End Function

    Private Sub TimerStart_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerStart.Tick
        ' TimerStart fires once only. When a power-down is handled, the rest is skipped, so the
        ' main client is never allowed to start.
        Me.TimerStart.Enabled = False
        If CheckForPowerDown() Then Exit Sub 'Shutdown requested so exit

        ' With managed GPRS the radio is switched off and starting stays blocked until
        ' TimerPreventAppStart ticks.
        If _bManagedGPRS Then
            pelritoUtils.PowerGPRS(0)
            Me.TimerPreventAppStart.Enabled = True
        End If

        CheckForAlert()
        StartShockSensor()
        If Me._bManagedGPRS = False Then
            _bOKToStartMainApp = True 'Unless there is communication just start the app
            If _bAllowUserEdit = True Then
                mylblUser.ForeColor = pelritoUtils.GetHeroColor
                mylblUser.UpdateColors()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Fires once. It allows the main client to start and, when editing is allowed, colours the
    ''' user label to show it can be changed.
    ''' </summary>
    Private Sub TimerPreventAppStart_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerPreventAppStart.Tick
        Me.TimerPreventAppStart.Enabled = False
        _bOKToStartMainApp = True
        If _bAllowUserEdit = True Then
            mylblUser.ForeColor = pelritoUtils.GetHeroColor
            mylblUser.UpdateColors()
        End If

    End Sub

    Private Sub mylblUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mylblUser.Click
    End Sub
    Private Sub mylblUser_eMyClick() Handles mylblUser.eMyClick
        If _bAllowUserEdit = False Then Exit Sub
        EditUser

    End Sub
    Private Sub mylnkCompany_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mylnkCompany.Click
    End Sub

    ''' <summary>
    ''' The company can only be entered while its placeholder is shown.
    ''' </summary>
    Private Sub mylnkCompany_eMyClick() Handles mylnkCompany.eMyClick
        If mylnkCompany.GetText().StartsWith("<") = False Then Exit Sub
        StartSipEntry("COMPANY", "Company", "", "")


    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' After the first check, the server is polled on every tenth tick, and the tracker is created
    ''' on first use.
    ''' </summary>
    Private Sub timerResetCheck_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerResetCheck.Tick
        _iTimeSinceMsgCheck = _iTimeSinceMsgCheck + 1
        If _iTimeSinceMsgCheck < 10 Then Exit Sub
        Me.lblMsgCheck.Visible = True
        _iTimeSinceMsgCheck = 0
        lblMsgCheck.Text = "T:" & DateTime.Now.Second
        If _myTracker Is Nothing Then initTracking()
        CheckServerForMessages()

    End Sub
End Class
