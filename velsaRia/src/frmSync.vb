''' <summary>
''' Runs a device synchronisation as a timer-driven state machine. It queues local job changes into
''' the OutBox folder, then optionally pings and logs into an FTP server. Over that connection it
''' downloads assignments, shared settings, managed jobs, forms and maps, and uploads the queue. It
''' finishes by applying forced company settings, which may trigger a patch download.
''' TimerProgress_Tick advances _iStage one step per tick and keeps its timer off while a step runs,
''' so steps never overlap; error text passed to UpdateStatus starts TimerAutoRetry, which sends the
''' flow back to stage 1 and can power-cycle GPRS first. A temp-folder marker file holding the
''' process id keeps a second instance from running alongside.
''' </summary>
Public Class frmSync
    ''' <summary>
    ''' Step of the sync state machine: 0 to 7 are the normal steps, 999 is the finishing pass and
    ''' anything above 999 closes the form. UpdateStatus also adds it to the transfer counters to
    ''' set the progress bar position.
    ''' </summary>
    Private _iStage As Integer = 0
    ''' <summary>
    ''' Recounted from every file in the OutBox after each job is queued, so photos, logs and SSF
    ''' copies count as well as job files.
    ''' </summary>
    Private _FilesToSend As Integer = 0
    Private _FilesToDownload As Integer = 0
    Private _iDownloadCount As Integer = 0
    Private _MapsToDownload As Integer = 0
    Private _iMapsDownloadCount As Integer = 0
    Private _iUploadCount As Integer = 0
    ''' <summary>
    ''' Set when the SYNC setting contains "Cloud"; when False the ping, login, download, form and
    ''' send steps are skipped and the queue stays in the OutBox (or goes to USB).
    ''' </summary>
    Private _bViaFTP As Boolean = False
    ''' <summary>
    ''' Drive letter taken from the SYNC setting when it mentions USB; an empty value means no USB
    ''' transfer at the end.
    ''' </summary>
    Private _sViaUSB As String = ""
    Private _bGetMaps As Boolean = False
    Private _bLanviVan As Boolean = False
    Private _bExportAsCSV As Boolean = False
    Private _bExportLatLng As Boolean = False
    Private myFTP As pelritoFTP
    Private _CoordTransformer As PFTCoordinateTransformer.CoordinateTransformer
    ''' <summary>
    ''' Retries left before the retry path power-cycles the phone instead of just going back to
    ''' stage 1; it only counts down when GPRS is managed.
    ''' </summary>
    Private _iCountDownToPhoneReset As Integer = 1
    Private _myTracker As obraNex.Tracker = Nothing
    Private _iTimeOutCount As Integer = 0
    ''' <summary>
    ''' Ticks of TimerAutoRetry since the last failure; the retry fires once it passes 5.
    ''' </summary>
    Private _iTimeToRetry As Integer = 0
    ''' <summary>
    ''' Tick counter for the phone reset sequence in TimerPhoneReboot_Tick, which uses tick 1, ticks
    ''' 10 and 15 as its switch points.
    ''' </summary>
    Private _iPhoneRebootSeq As Integer = 0
    Private _bManagedGPRS As Boolean = False
    ''' <summary>
    ''' Set when another instance already owns the sync marker file, so closing this form must not
    ''' delete that file.
    ''' </summary>
    Private _ForceQuickClose As Boolean = False
    Private _iTotalFeatureCount As Integer
    Private _bSendPPToAutomatedServer As Boolean = False
    ''' <summary>
    ''' Set after a patch has been unpacked so the finishing stage closes the form instead of
    ''' waiting for the user.
    ''' </summary>
    Private _bQuickExit As Boolean = False
    ''' <summary>
    ''' Per-class feature tallies built from each job file that was uploaded, used for the delivery
    ''' notification text.
    ''' </summary>
    Private _summmaryClasses As New List(Of classSummary)

    ''' <summary>
    ''' Reads the coordinate system settings file from the data folder and loads it into the
    ''' transformer. An empty or missing file leaves the transformer without settings, and later
    ''' transforms then depend on whatever its defaults are; load failures are reported but not
    ''' rethrown.
    ''' </summary>
    Public Sub pelritoLoadCoordTransformer()
        Dim sCSSysSettings As String = pelritoUtils.ReadCompleteFile(pelritoUtils.GetMyDaldarixFolder() & "\K-GPScoordsys.dat")
        If sCSSysSettings = "" Then Exit Sub
        Try
            ' Requires _CoordTransformer to exist already; ENtoLatLng creates it before calling
            ' here.
            Dim oCoordResult As PFTCoordinateTransformer.CoordinateTransformerErrorCode = _CoordTransformer.LoadTransformerSettings(sCSSysSettings)
            If oCoordResult = PFTCoordinateTransformer.CoordinateTransformerErrorCode.CoordinateTransformerErrorInitializationFailed Then
                MessageBox.Show("Tranformer Failed " & sCSSysSettings)
                Exit Sub
            End If
        Catch ex As Exception
            MessageBox.Show("Serious Cooord Problem: " & sCSSysSettings)
        End Try
    End Sub

    ''' <summary>
    ''' Converts a grid easting, northing and height to WGS84 latitude, longitude and altitude
    ''' through the ByRef outputs. The transformer is created and loaded lazily on the first call,
    ''' so the settings file is only read when a lat/long export actually needs it. Returns False if
    ''' the transform throws, leaving the outputs as they were.
    ''' </summary>
    Private Function ENtoLatLng(ptENZ As pelritoMaths.dPT3d, ByRef dLat As Double, ByRef dLng As Double, ByRef dAlt As Double) As Boolean
        If _CoordTransformer Is Nothing Then
            Beep()
            _CoordTransformer = New PFTCoordinateTransformer.CoordinateTransformer
            Beep()
            pelritoLoadCoordTransformer()
            Beep()
        End If

        Try
            ' Transform to Lat/Lon coords
            _CoordTransformer.TransformToWGS84(ptENZ.X, ptENZ.Y, ptENZ.Z, dLat, dLng, dAlt)
        Catch
            Return False
        End Try
        Return True
    End Function

    Private Sub CreateTSIPCoordTransform()

    End Sub

    Private Sub ResetSetProgressBarMax()
        ' Progress maximum is a fixed base plus every known transfer; for example 3 outbox files,
        ' 2 assignments and no maps give a maximum of 12. It is recalculated whenever one of those
        ' counts changes.
        pelritoProgressBar.SetMax(7 + _FilesToSend + _FilesToDownload + _MapsToDownload)
    End Sub

    ''' <summary>
    ''' Single-instance guard using a temp file that holds the owning process id. "OPEN" returns
    ''' True when the file names a process that is still running, otherwise it claims the file with
    ''' this process id and returns False. "CLOSE" removes the file unless this form was itself a
    ''' rejected duplicate. Any other argument falls through and returns the default False.
    ''' </summary>
    Public Function CheckForExistingInstance(sFunction As String) As Boolean
        Dim sSyncProcessFile As String = pelritoUtils.GetTempFolder() & "\SyncProcess.txt"
        If sFunction = "CLOSE" Then
            If Not _ForceQuickClose Then
                pelritoUtils.DeleteFile(sSyncProcessFile)
            End If
            Return True
        End If
        If sFunction = "OPEN" Then
            Dim sMyPID As String = System.Diagnostics.Process.GetCurrentProcess().Id.ToString
            Dim bFileExists As Boolean = System.IO.File.Exists(sSyncProcessFile)
            If bFileExists Then
                Dim sOtherPID As String = pelritoUtils.ReadCompleteFile(sSyncProcessFile)
                Try
                    ' GetProcessById throws when no process with that id exists, so a stale file
                    ' left by a crashed run falls through to the catch and is taken over below.
                    Dim oP As System.Diagnostics.Process = System.Diagnostics.Process.GetProcessById(pelritoUtils.ToInt(sOtherPID))
                    Return True
                Catch
                End Try
            End If

            pelritoUtils.WriteCompleteFile(sSyncProcessFile, sMyPID)
            Return False
        End If
    End Function

    Private Sub frmSync_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        CheckForExistingInstance("CLOSE")
    End Sub

    Private Sub frmSync_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' A second instance closes straight away; _ForceQuickClose stops its Closing handler from
        ' deleting the first instance's marker file.
        If CheckForExistingInstance("OPEN") Then
            _ForceQuickClose = True
            Me.Close()
            Exit Sub
        End If
        ' On a PC the form and progress bar are enlarged; on the device the designer sizes are
        ' kept.
        If pelritoUtils.isPC() Then
            Me.Width = 400
            Me.Height = 500
            pelritoProgressBar.Width *= 2
            pelritoProgressBar.Height *= 2
        End If
        pelritoProgressBar.SetImages(pelritoUtils.GetMyMobileResourcesFile("Cloud.png"), pelritoUtils.GetMyMobileResourcesFile("CloudOrange.png"))
        ResetSetProgressBarMax()
        ' Moves this link just past the right edge of the form so it is not visible.
        lnkDummy.Left = Me.Width
        lblSummary.Text = ""
        If pelritoUtils.GetConfigSetting("SYNC").Contains("Cloud") Then
            _bViaFTP = True
        End If
        If pelritoUtils.GetConfigSetting("SYNC").Contains("USB") Then
            ' Takes the second apostrophe-separated field of the SYNC setting as the USB drive
            ' letter.
            _sViaUSB = pelritoUtils.getCSVField(1, pelritoUtils.GetConfigSetting("SYNC"), "'")
        End If
        If pelritoUtils.GetConfigSetting("WORKFLOW").ToUpper = "LANVIVAN" Then
            _bLanviVan = True
        End If
        If pelritoUtils.GetConfigSetting("EXPORTFORMAT").ToUpper.Contains("CSV") Then
            _bExportAsCSV = True
        End If

        If pelritoUtils.GetConfigSetting("MANAGEDGPRS") = "True" Then
            _bManagedGPRS = True
        End If

        If pelritoUtils.GetConfigSetting("SENDTOPPSERVER") = "True" Then
            _bSendPPToAutomatedServer = True
        End If

        Me.Text = pelritoUtils.GetAppName() & "-Sync " & pelritoUtils.GetConfigSetting("COMPANY")
        mylnkAbort.SetText("Abort")

        ' Shows the map-sync toggle where configured and restores the last MapSync choice into
        ' _bGetMaps.
        ResetLastMapSyncEnabled()

        Me.TopMost = True
        If pelritoUtils.isPC Then Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedToolWindow
        ' Starts the state machine at stage 0 on the first timer tick.
        TimerProgress.Enabled = True
    End Sub

    ''' <summary>
    ''' Central status sink for this form and for the FTP helper's events. Messages starting with
    ''' "#" go to the summary label without the "#", others to the status line. Any message
    ''' containing one of the known connection-failure phrases also starts TimerAutoRetry, so
    ''' callers only need to report the error text to get an automatic retry.
    ''' </summary>
    Private Sub UpdateStatus(sMsg As String)
        ' Position is the stage number plus all transfer counters, so it climbs both between steps
        ' and during file transfers.
        pelritoProgressBar.SetVal(_iStage + _iUploadCount + _iDownloadCount + _iMapsDownloadCount)
        If sMsg.StartsWith("#") Then
            lblSummary.Text = sMsg.Substring(1)
            lblSummary.Refresh()
        Else
            lblStatus.Text = sMsg
            lblStatus.Refresh()
        End If

        If sMsg.Contains("Unable to resolve") Or sMsg.Contains("unreachable") Or sMsg.Contains("SendErr") Or sMsg.Contains("GetErr") Then 'no connection
            _iTimeToRetry = 0
            TimerAutoRetry.Enabled = True
        End If
    End Sub

    Private Sub UpdateProgressBar()

    End Sub


    ''' <summary>
    ''' Four-digit random tag used to make outbox and job names distinct, for example 0.1234 × 9999
    ''' ≈ 1233.8, formatted as "1234".
    ''' </summary>
    Private Function PartialSuffix() As String
        Dim oRand As New System.Random
        Return (oRand.NextDouble * 9999).ToString("0000")
    End Function


    ''' <summary>
    ''' A line is uploaded in changes-only mode when it carries a non-empty _EDITTED field, records
    ''' a finish time or records a feature deletion; everything else is treated as unchanged.
    ''' </summary>
    Private Function isLineWorthSending(sLine As String) As Boolean
        If pelritoUtils.ExtractJSONfield("_EDITTED", sLine) <> "" Then Return True
        If sLine.StartsWith("{FinishedTime") Then Return True
        If sLine.StartsWith("{FEATUREDELETE") Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Writes to sPartialJOB the job's first line followed by every line worth sending that comes
    ''' after the last "Job Sent" marker, or after the first changed line when no marker exists yet.
    ''' On success it appends a new marker to the job, so the next sync starts from there. Returns
    ''' False, leaving no partial file, when there is nothing new. Example: header, plain, edited,
    ''' marker, edited starts at the marker's index 3, skips 3 lines and writes the header plus the
    ''' final edited line.
    ''' </summary>
    Private Function BuildChangesFile(sJOB As String, sPartialJOB As String) As Boolean
        Dim myReader As New System.IO.StreamReader(sJOB)
        Dim iPos As Integer = 0
        Dim iFirstNonHeaderPos As Integer = -1
        Dim iLineCount As Integer = 0
        Dim iPartLineCount As Integer = 0
        Dim sHeaderLine As String = ""
        Dim sNextLine As String = ""

        Do
            sNextLine = myReader.ReadLine()
            If sNextLine Is Nothing Then Exit Do
            ' The first line of the job is its header and is always copied to the partial file so
            ' the receiver knows which job the changes belong to.
            If sHeaderLine = "" Then sHeaderLine = sNextLine
            If iFirstNonHeaderPos = -1 Then
                If isLineWorthSending(sNextLine) Then iFirstNonHeaderPos = iPos
            End If

            ' Checked on every line and unconditionally, so the latest marker overrides an earlier
            ' changed line and earlier markers.
            If sNextLine.StartsWith("{Comment:""Job Sent") Then
                iFirstNonHeaderPos = iPos
            End If

            iPos += 1
        Loop
        myReader.Close()
        If iFirstNonHeaderPos = -1 Then
            UpdateStatus("Nothing To Send")
            pelritoUtils.pauseForSecs(1)
            Return False
        End If
        myReader = New System.IO.StreamReader(sJOB)
        ' Skips exactly iFirstNonHeaderPos lines, so the line at that index is the first one
        ' tested in the copy loop below.
        For i As Integer = 1 To iFirstNonHeaderPos
            myReader.ReadLine()
        Next
        Dim myWriter As New System.IO.StreamWriter(sPartialJOB)

        myWriter.WriteLine(sHeaderLine)
        Do
            sNextLine = myReader.ReadLine()
            If sNextLine Is Nothing Then Exit Do
            If isLineWorthSending(sNextLine) Then
                myWriter.WriteLine(sNextLine)
                iPartLineCount += 1
            End If

            iLineCount += 1
        Loop
        myWriter.Close()
        myReader.Close()

        ' Only a header would have been written, so the partial file is removed and no marker is
        ' appended.
        If iPartLineCount = 0 Then
            System.IO.File.Delete(sPartialJOB)
            Return False
        End If

        ' The marker line does not pass isLineWorthSending itself, so it is never uploaded but
        ' still moves the starting point for later syncs.
        pelritoUtils.AppendToFile(sJOB, "{Comment:""Job Sent @ " & pelritoUtils.StandardDate(Date.Now, True) & """,}")
        Return True
    End Function

    ''' <summary>
    ''' Builds the OutBox file name from the job's base name, an optional device name prefix or
    ''' suffix taken from OUTBOXFORMAT, and an optional bracketed partial tag. Example: job
    ''' "Site.JFL", DEVICE "D7", OUTBOXFORMAT "Suffix Device" and tag "0421" give
    ''' "OutBox\SiteD7(0421).JFL".
    ''' </summary>
    Private Function mkOutboxFileName(sOutboxFolder As String, sJob As String, sPartialSuffix As String)
        Dim sResult As String = ""
        Dim sJobBase As String = System.IO.Path.GetFileNameWithoutExtension(sJob)
        Dim sPrefix As String = ""
        Dim sSuffix As String = ""
        ' "Suffix Device" is tested first because it also contains "Device"; the prefix branch is
        ' only reached when the suffix form is absent.
        If pelritoUtils.GetConfigSetting("OUTBOXFORMAT").Contains("Suffix Device") Then
            sSuffix = pelritoUtils.GetConfigSetting("DEVICE")
        Else
            If pelritoUtils.GetConfigSetting("OUTBOXFORMAT").Contains("Device") Then
                sPrefix = pelritoUtils.GetConfigSetting("DEVICE")
            End If
        End If
        sResult = sOutboxFolder & "\" & sPrefix & sJobBase & sSuffix
        If sPartialSuffix <> "" Then
            sResult &= "(" & sPartialSuffix & ")"
        End If
        sResult &= ".JFL"
        Return (sResult)
    End Function

    ''' <summary>
    ''' Reads only the job's first line; a job is always sent whole when that header has
    ''' ForceAllSend "Yes" or a JobType containing "Survey". An empty file returns False.
    ''' </summary>
    Private Function isForceSendAll(sJob As String) As Boolean
        Dim myReader As New System.IO.StreamReader(sJob)
        Dim sJSON As String = myReader.ReadLine()
        myReader.Close()
        If sJSON Is Nothing Then Return False

        Dim sForce As String = pelritoUtils.ExtractJSONfield("ForceAllSend", sJSON)
        If sForce = "Yes" Then Return True

        Dim sJobType As String = pelritoUtils.ExtractJSONfield("JobType", sJSON)
        If sJobType.Contains("Survey") Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Copies the job's .LOG file, if any, beside the outbox copy with the same base name, so
    ''' "Site(0421).JFL" gets "Site(0421).LOG". The copy overwrites an older one.
    ''' </summary>
    Private Sub CopyAnyVideoLogs(sJob As String, sOutBoxFile As String)
        sJob = System.IO.Path.ChangeExtension(sJob, ".LOG")
        If Not System.IO.File.Exists(sJob) Then Exit Sub

        sOutBoxFile = System.IO.Path.ChangeExtension(sOutBoxFile, ".LOG")
        System.IO.File.Copy(sJob, sOutBoxFile, True)
    End Sub

    ''' <summary>
    ''' Moves the job's .unsyncd count into the OutBox beside the outgoing file. When the outbox
    ''' already has one, the two values are added, so 3 pending in the job and 2 in the outbox leave
    ''' 5 in the outbox. The job's file is deleted either way.
    ''' </summary>
    Private Sub MoveUnSyncd(sJob As String, sOutBoxFile As String)
        sJob = System.IO.Path.ChangeExtension(sJob, ".unsyncd")
        If Not System.IO.File.Exists(sJob) Then Exit Sub

        sOutBoxFile = System.IO.Path.ChangeExtension(sOutBoxFile, ".unsyncd")
        If Not System.IO.File.Exists(sOutBoxFile) Then
            pelritoUtils.CopyFile(sJob, sOutBoxFile)
            pelritoUtils.DeleteFile(sJob)
            Exit Sub
        End If

        Dim sinisyncdValue = pelritoUtils.ReadCompleteFile(sJob)
        Dim soutsyncdValue = pelritoUtils.ReadCompleteFile(sOutBoxFile)

        soutsyncdValue = (pelritoUtils.ToInt(sinisyncdValue) + pelritoUtils.ToInt(soutsyncdValue)).ToString
        pelritoUtils.WriteCompleteFile(sOutBoxFile, soutsyncdValue)
        pelritoUtils.DeleteFile(sJob)
    End Sub

    ''' <summary>
    ''' Copies every .SSF file in the job's folder to the OutBox, overwriting, and then renames each
    ''' source to .backupSSF so the next sync does not pick it up again.
    ''' </summary>
    Private Sub CopyAnySSFfiles(sJob As String, sOutBoxFolder As String)
        Dim sSSFfiles() As String
        sSSFfiles = System.IO.Directory.GetFiles(System.IO.Path.GetDirectoryName(sJob), "*.SSF")
        Dim sSrcSSF As String
        Dim sDestSSF As String
        Dim sTemp As String
        For Each sSrcSSF In sSSFfiles
            sDestSSF = sOutBoxFolder & "\" & System.IO.Path.GetFileName(sSrcSSF)
            System.IO.File.Copy(sSrcSSF, sDestSSF, True)
            sTemp = System.IO.Path.ChangeExtension(sSrcSSF, ".backupSSF")
            System.IO.File.Move(sSrcSSF, sTemp)
        Next
    End Sub

    ''' <summary>
    ''' A job counts as finished when a .FIN file with the same base name sits beside it;
    ''' ProcessIndiviualManagedJob creates and removes that file.
    ''' </summary>
    Private Function isJobFinished(sJOB As String) As Boolean
        If System.IO.File.Exists(System.IO.Path.ChangeExtension(sJOB, ".FIN")) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Queues one job into the OutBox, either as a changes-only partial file or as a full copy, and
    ''' brings along its log, pending-count and SSF files. It then writes any CSV conversions and
    ''' stamps a .syncd file with the time. The outbox file count and progress maximum are refreshed
    ''' afterwards because this adds several files.
    ''' </summary>
    Private Sub ExtractChangesFromNamedJob(sJob As String)
        If Not System.IO.File.Exists(sJob) Then Exit Sub


        Dim bRemoveLines As Boolean = False
        Dim sOutboxfolder As String = pelritoUtils.GetMyDaldarixFolder() & "\OutBox"
        Dim sDestFile As String = ""
        Dim sCSVdump As String = pelritoUtils.GetConfigSetting("SYNCDUMP")

        ' Changes-only mode needs "Change" in the SYNC setting and a header that does not force a
        ' full send; the random tag keeps repeated partial sends of one job from overwriting each
        ' other in the OutBox.
        If pelritoUtils.GetConfigSetting("SYNC").Contains("Change") And Not isForceSendAll(sJob) Then  'only send part of it and remove those lines from self
            sDestFile = mkOutboxFileName(sOutboxfolder, sJob, PartialSuffix)
            ' The result is not checked; when nothing changed no partial file exists, and the
            ' later conversion steps test for the file before reading it.
            BuildChangesFile(sJob, sDestFile)
            bRemoveLines = True
        Else
            sDestFile = mkOutboxFileName(sOutboxfolder, sJob, "")
            System.IO.File.Copy(sJob, sDestFile, True)
            bRemoveLines = False
        End If

        CopyAnyVideoLogs(sJob, sDestFile)
        MoveUnSyncd(sJob, sDestFile)

        ' SSF files travel with partial sends and with finished jobs, but not with full copies of
        ' jobs still in progress.
        If bRemoveLines Or isJobFinished(sJob) Then CopyAnySSFfiles(sJob, sOutboxfolder)

        ' The LANVIVAN workflow gets its own single-sheet CSV; otherwise a standard per-class CSV
        ' is written only when EXPORTFORMAT asks for CSV.
        If _bLanviVan Then
            ConvertJFLtoLanviVanCSV(sDestFile)
        Else
            If _bExportAsCSV Then
                ConvertJFLtoCSV(sDestFile)
            End If
        End If
        ' SYNCDUMP "CSV" writes a second export of the whole job, not the partial file, into a
        ' CSVexports folder named after the job.
        If sCSVdump = "CSV" Then
            Dim sExportFolder As String = pelritoUtils.GetMyDaldarixFolder() & "\CSVexports"
            System.IO.Directory.CreateDirectory(sExportFolder)
            sExportFolder &= "\" & System.IO.Path.GetFileName(sJob)
            ConvertJFLtoCSV(sJob, sExportFolder)
        End If


        pelritoUtils.WriteCompleteFile(System.IO.Path.ChangeExtension(sJob, ".syncd"), pelritoUtils.StandardDate(Date.Now, True))
        ' Counts every file in the OutBox, including files queued by earlier jobs in the same
        ' pass.
        _FilesToSend = pelritoUtils.GetFileCount(sOutboxfolder, "*.*")
        ResetSetProgressBarMax()
    End Sub

    ''' <summary>
    ''' Queues the job named in CURRENTJOB; a missing or unset job is skipped.
    ''' </summary>
    Private Sub ExtractChangesFromCurrentJob()
        Dim sJob As String = pelritoUtils.GetConfigSetting("CURRENTJOB")
        If Not System.IO.File.Exists(sJob) Then Exit Sub
        ExtractChangesFromNamedJob(sJob)
    End Sub

    ''' <summary>
    ''' Each .lnk file in the OutBox holds the path of a job to queue; the link is deleted after its
    ''' job is processed so the job is queued only once.
    ''' </summary>
    Private Sub ExtractChangesFromFinishedJobs()
        Dim sLinks() As String
        Dim sOutboxfolder As String = pelritoUtils.GetMyDaldarixFolder() & "\OutBox"
        sLinks = System.IO.Directory.GetFiles(sOutboxfolder, "*.lnk")
        Dim sLnk As String
        Dim sJob As String
        For Each sLnk In sLinks
            sJob = pelritoUtils.ReadCompleteFile(sLnk)
            ExtractChangesFromNamedJob(sJob)
            pelritoUtils.DeleteFile(sLnk)
        Next


    End Sub

    ''' <summary>
    ''' Makes a .PPJFL copy of every queued job file so SendOutboxToFTP can route it to the separate
    ''' automated-server folder.
    ''' </summary>
    Private Sub DuplicateJFLSs()
        Dim sJFLs() As String
        Dim sOutboxfolder As String = pelritoUtils.GetMyDaldarixFolder() & "\OutBox"
        sJFLs = System.IO.Directory.GetFiles(sOutboxfolder, "*.JFL")
        Dim sJFL As String
        Dim sPPJFL As String
        For Each sJFL In sJFLs
            sPPJFL = System.IO.Path.ChangeExtension(sJFL, ".PPJFL")
            pelritoUtils.CopyFile(sJFL, sPPJFL)
        Next
    End Sub

    ''' <summary>
    ''' Adds one to the matching class tally or creates a new one, which starts at 1; the match is
    ''' case-sensitive.
    ''' </summary>
    Private Sub IncrementFeatureCount(ByVal summmaryClasses As List(Of classSummary), ByVal sNewFeature As String)
        For Each c As classSummary In summmaryClasses
            If c.sClass = sNewFeature Then
                c.iCount += 1
                Exit Sub
            End If
        Next
        'not yet existing class therefore add one
        summmaryClasses.Add(New classSummary(sNewFeature))
    End Sub

    ''' <summary>
    ''' Counts every line with a non-empty _CLASS field in one job file into the given list of
    ''' tallies.
    ''' </summary>
    Private Sub AddToSummary(ByVal summmaryClasses As List(Of classSummary), ByVal sJFL As String)
        Dim myReader As New System.IO.StreamReader(sJFL)
        Dim sLine As String
        Dim sNewClass As String
        Do
            sLine = myReader.ReadLine()
            If sLine Is Nothing Then Exit Do
            sNewClass = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
            If sNewClass <> "" Then
                IncrementFeatureCount(summmaryClasses, sNewClass)
            End If
        Loop
        myReader.Close()
    End Sub


    ''' <summary>
    ''' Appends one line per send attempt to the delivery log, with the time, COMPLETED or ABORTED,
    ''' and the current summary text with its line breaks turned into tabs so the entry stays on one
    ''' line.
    ''' </summary>
    Private Sub SaveSendReport(bFinished As Boolean)
        Dim sFile As String = pelritoUtils.GetMyDaldarixFolder() & "\K-Delivery.TXT"
        Dim sEvent As String = pelritoUtils.StandardDate(Date.Now, True) & ":" & IIf(bFinished, "COMPLETED", "ABORTED") & " " & lblSendSummary.Text.Replace(System.Environment.NewLine, vbTab)
        pelritoUtils.AppendToFile(sFile, sEvent)
    End Sub

    Private Function NOTUSEDGenerateSendSummary() As Integer
        Dim sJFLs() As String
        Dim sOutboxfolder As String = pelritoUtils.GetMyDaldarixFolder() & "\OutBox"
        sJFLs = System.IO.Directory.GetFiles(sOutboxfolder, "*.JFL")
        Dim sJFL As String
        For Each sJFL In sJFLs
            AddToSummary(_summmaryClasses, sJFL)
        Next
    End Function

    ''' <summary>
    ''' Rebuilds the delivery notification from all class tallies, one line per class, and returns
    ''' the total feature count; a total of 0 adds "No new changes".
    ''' </summary>
    Private Function GenerateSummaryMessage()
        Dim iCount As Integer = 0
        lblSendSummary.Text = "Delivery Notification:" & System.Environment.NewLine
        For Each c As classSummary In _summmaryClasses
            With lblSendSummary
                .Text &= c.iCount & " " & c.sClass & "(s)" & System.Environment.NewLine
                iCount += c.iCount
            End With
        Next
        If iCount = 0 Then lblSendSummary.Text &= "No new changes"
        Return iCount
    End Function


    ''' <summary>
    ''' Stretches the summary label to the form's width and down to 10 pixels above the status line,
    ''' then shows it above the other controls.
    ''' </summary>
    Private Sub DisplaySummary()
        lblSendSummary.Width = Me.Width
        lblSendSummary.Height = lblStatus.Top - lblSendSummary.Top - 10
        lblSendSummary.Visible = True
        lblSendSummary.BringToFront()
    End Sub

    ''' <summary>
    ''' Accepts a zip entry name only when it stays below the extraction folder: after turning "/"
    ''' into "\", names that start with "\", contain ":" or have any segment made only of dots and
    ''' spaces are rejected. Example: "maps/a.grp" passes, while "maps/../a.grp" and "C:/a.grp"
    ''' fail. Empty names also fail.
    ''' </summary>
    Private Function isEntryInsideFolder(sEntryName As String) As Boolean
        If sEntryName Is Nothing OrElse sEntryName = "" Then Return False
        Dim sName As String = sEntryName.Replace("/", "\")
        If sName.StartsWith("\") OrElse sName.IndexOf(":") >= 0 Then Return False
        For Each sPart As String In sName.Split("\"c)
            ' Empty segments from doubled separators are allowed; only segments such as "." or
            ' ".." that trim to nothing are refused.
            If sPart <> "" AndAlso sPart.TrimEnd("."c, " "c) = "" Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Unpacks an assignment package into a MobileData subfolder named after the package and then
    ''' deletes the package. Entries are written straight under that folder without creating their
    ''' subfolders first.
    ''' </summary>
    Private Function UnzipAssignment(sZIP As String) As Boolean
        Dim oUnZip As New C1.C1Zip.C1ZipFile(sZIP)
        Dim sFormFolder As String = pelritoUtils.GetMyDaldarixFolder() & "\MobileData\" & System.IO.Path.GetFileNameWithoutExtension(sZIP)

        UpdateStatus("Unpack " & System.IO.Path.GetFileNameWithoutExtension(sZIP))
        Dim oEntry As C1.C1Zip.C1ZipEntry

        System.IO.Directory.CreateDirectory(sFormFolder)
        Dim sLocalFile As String
        For Each oEntry In oUnZip.Entries
            If Not isEntryInsideFolder(oEntry.FileName) Then Continue For
            sLocalFile = sFormFolder & "\" & oEntry.FileName
            oUnZip.Entries.Extract(oEntry.FileName, sLocalFile)
        Next
        oUnZip.Close()
        oUnZip = Nothing
        pelritoUtils.DeleteFile(sZIP)
        Return True
    End Function

    ''' <summary>
    ''' Unpacks the form package into its own folder, the Forms folder, overwriting same-named
    ''' files, and then deletes the package.
    ''' </summary>
    Private Function UnZipFormPackage(sZip As String) As Boolean
        Dim oUnZip As New C1.C1Zip.C1ZipFile(sZip)
        Dim sFormFolder As String = System.IO.Path.GetDirectoryName(sZip)
        UpdateStatus("Unpack " & System.IO.Path.GetFileNameWithoutExtension(sZip))
        Dim oEntry As C1.C1Zip.C1ZipEntry
        Dim sLocalFile As String
        For Each oEntry In oUnZip.Entries
            If Not isEntryInsideFolder(oEntry.FileName) Then Continue For
            sLocalFile = sFormFolder & "\" & oEntry.FileName
            oUnZip.Entries.Extract(oEntry.FileName, sLocalFile)
        Next
        oUnZip.Close()
        oUnZip = Nothing
        pelritoUtils.DeleteFile(sZip)
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds the cached child-feature list from the first line of each form definition. Each
    ''' non-empty ChildFeatures value is appended with a leading comma, so forms listing "A" and
    ''' "B,C" give ",A,B,C". The cache is deleted first, so no child features or a missing forms
    ''' folder leave no cache file.
    ''' </summary>
    Private Function RefreshChildList(sFormFolder As String) As Boolean
        Dim sChildListFile As String = pelritoUtils.GetMyDaldarixFolder() & "\Cache\ChildList.TXT"
        pelritoUtils.DeleteFile(sChildListFile)

        If Not System.IO.Directory.Exists(sFormFolder) Then Return False
        Dim JSNs() As String = System.IO.Directory.GetFiles(sFormFolder, "*.JSN")
        Dim sChildList As String = ""
        Dim sChildFeatures As String
        Dim sFile As String
        Dim myReader As System.IO.StreamReader
        Dim sLine As String
        For Each sFile In JSNs
            myReader = New IO.StreamReader(sFile)
            sLine = myReader.ReadLine()
            myReader.Close()
            If sLine Is Nothing Then Continue For
            sChildFeatures = pelritoUtils.ExtractJSONfield("ChildFeatures", sLine)
            If sChildFeatures <> "" Then sChildList &= "," & sChildFeatures
        Next
        If sChildList <> "" Then pelritoUtils.WriteCompleteFile(sChildListFile, sChildList)
        Return True
    End Function

    ''' <summary>
    ''' Installs a map zip into the mapping folder, choosing the subfolder from the zip name and its
    ''' contents. A name with "-" becomes nested folders ("Town-North" → "Town\North"); otherwise a
    ''' GRP map goes into "Town\Town" and a tile set with INX entries into the tile folder plus
    ''' "Town", the INX choice winning when both appear. Zips with neither type are not extracted.
    ''' </summary>
    Private Function ExplodeZipIntoCorrectLocation(sZIP As String, bDelZIP As Boolean) As Boolean
        UpdateStatus("Opening Zip Package")
        Dim oUnZip As New C1.C1Zip.C1ZipFile(sZIP)
        Dim bGRP As Boolean = False
        Dim bINX As Boolean = False
        Dim oEntry As C1.C1Zip.C1ZipEntry

        ' First pass only detects content type so the destination can be chosen before anything is
        ' written.
        For Each oEntry In oUnZip.Entries
            If oEntry.FileName.ToUpper.Contains(".GRP") Then bGRP = True
            If oEntry.FileName.ToUpper.Contains(".INX") Then bINX = True
        Next

        Dim sSubFolder As String = ""
        If bGRP Or bINX Then
            Dim sMapFolder As String = System.IO.Path.GetFileNameWithoutExtension(sZIP)
            If sMapFolder.Contains("-") Then
                sSubFolder = sMapFolder.Replace("-", "\")
            Else
                If bGRP Then sSubFolder = sMapFolder & "\" & sMapFolder ' sMapFolder For GRP only or Sat No folder and mapfolder for ZOOM Levels
                If bINX Then sSubFolder = "BingMapTiles\" & sMapFolder
            End If

            UpdateStatus("Extracting Map Update")
            Dim sLocalFile As String
            Dim sDestFolder As String = ""
            sDestFolder = pelritoUtils.GetMyMappingMobileFolder() & "\" & sSubFolder
            System.IO.Directory.CreateDirectory(sDestFolder)
            ' Old GRP files are cleared first so a map whose file names changed does not keep
            ' stale parts.
            If bGRP Then pelritoUtils.DeleteFiles(sDestFolder, "*.GRP")

            For Each oEntry In oUnZip.Entries
                If Not isEntryInsideFolder(oEntry.FileName) Then Continue For
                sLocalFile = sDestFolder & "\" & oEntry.FileName
                ' Deleting before extracting means each entry fully replaces the previous file of
                ' the same name.
                pelritoUtils.DeleteFile(sLocalFile)
                oUnZip.Entries.Extract(oEntry.FileName, sLocalFile)
                ' In tile sets each .BAG file is renamed after its folder, so "...\Town\tiles.BAG"
                ' becomes "...\Town\Town.BAG".
                If bINX And System.IO.Path.GetExtension(sLocalFile).ToUpper = ".BAG" Then
                    pelritoUtils.RenameFile(sLocalFile, System.IO.Path.GetDirectoryName(sLocalFile) & "\" & System.IO.Path.GetFileName(System.IO.Path.GetDirectoryName(sLocalFile)) & ".BAG")
                End If
            Next

        End If
        oUnZip.Close()
        oUnZip = Nothing
        If bDelZIP Then pelritoUtils.DeleteFile(sZIP)
        Return True
    End Function


    ''' <summary>
    ''' Photos and SSF files go in the first upload pass; every other file waits for the second.
    ''' </summary>
    Private Function isAFirstPassFile(sEXT As String) As Boolean
        sEXT = sEXT.ToUpper
        If sEXT = ".JPG" Then Return True
        If sEXT = ".SSF" Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Moves all files of one folder into zips named after the folder plus a tilde timestamp, up to
    ''' 26 files per zip, and then removes the folder if it is empty. Each file is deleted right
    ''' after it is added, so a failure part way leaves the rest in the folder for the next run.
    ''' </summary>
    Private Function ZipFolder(sFolder As String) As String
        Dim iZipCount As Integer
        Dim oZip As C1.C1Zip.C1ZipFile
        Dim sNewZipFile As String
        Dim sToZip() As String
        Dim sFile As String
        Try
            sToZip = System.IO.Directory.GetFiles(sFolder)
            If sToZip.Count <= 0 Then Return True
            oZip = New C1.C1Zip.C1ZipFile
            ' Starting at 999 forces a new zip for the first file without closing a zip that does
            ' not exist yet.
            iZipCount = 999
            For Each sFile In sToZip
                If iZipCount > 25 Then
                    If iZipCount < 999 Then
                        oZip.Close()
                        ' The pause before the next zip is named makes its one-second timestamp
                        ' differ from the zip just closed.
                        pelritoUtils.pauseForSecs(2)
                    End If
                    sNewZipFile = sFolder & Now.ToString("~yyyyMMddhhmmss") & ".zip"
                    oZip.Create(sNewZipFile)
                    iZipCount = 0
                End If
                oZip.Entries.Add(sFile)

                pelritoUtils.DeleteFile(sFile)
                iZipCount += 1
            Next
            oZip.Close()
            oZip = Nothing
        Catch ex As Exception
            MessageBox.Show("Problem Zip:" & ex.Message)
            Return False
        End Try
        Try
            System.IO.Directory.Delete(sFolder)
        Catch
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Zips each subfolder of the OutBox so whole folders travel as files; used for the LANVIVAN
    ''' workflow.
    ''' </summary>
    Private Sub ZipOutboxFolders()
        Dim sSubFolders() As String
        Dim sOutboxfolder As String = pelritoUtils.GetMyDaldarixFolder() & "\OutBox"
        sSubFolders = System.IO.Directory.GetDirectories(sOutboxfolder)
        Dim sSubFolder As String
        For Each sSubFolder In sSubFolders
            UpdateStatus("Zipping:" & System.IO.Path.GetFileName(sSubFolder))
            ZipFolder(sSubFolder)
        Next
    End Sub

    ''' <summary>
    ''' Groups the OutBox photos into PhotoGroup zips named with the device and a timestamp, up to
    ''' 21 photos per zip, deleting each photo once added. No photos returns True without creating a
    ''' zip.
    ''' </summary>
    Private Function ZipOutboxPhotos()
        Dim sAllFiles() As String
        Dim sOutboxfolder As String = pelritoUtils.GetMyDaldarixFolder() & "\OutBox"
        Dim sDevice As String = pelritoUtils.GetConfigSetting("DEVICE")
        Try
            sAllFiles = System.IO.Directory.GetFiles(sOutboxfolder, "*.JPG")
            If sAllFiles.Count <= 0 Then Return True
            Dim oZip As New C1.C1Zip.C1ZipFile
            Dim iZipCount As Integer = 999
            Dim sNewZipFile As String
            For Each sFile As String In sAllFiles
                If iZipCount > 20 Then
                    If iZipCount < 999 Then
                        oZip.Close()
                        pelritoUtils.pauseForSecs(2)
                    End If
                    sNewZipFile = sOutboxfolder & "\PhotoGroup-" & sDevice & "-" & Now.ToString("yyyyMMddhhmmss") & ".zip"
                    oZip.Create(sNewZipFile)
                    iZipCount = 0
                End If
                oZip.Entries.Add(sFile)

                pelritoUtils.DeleteFile(sFile)
                iZipCount += 1
            Next
            oZip.Close()
            oZip = Nothing
        Catch ex As Exception
            MessageBox.Show("Problem Zip:" & ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Deletes the photo with the same file name from the current job's folder, used after a photo
    ''' has been uploaded when images should not stay on the device.
    ''' </summary>
    Private Sub DeleteJobImage(sFile As String)
        Dim sCurrentJob As String = pelritoUtils.GetConfigSetting("CURRENTJOB")
        Dim sFullFile As String = System.IO.Path.GetDirectoryName(sCurrentJob) & "\" & System.IO.Path.GetFileName(sFile)
        pelritoUtils.DeleteFile(sFullFile)
    End Sub

    ''' <summary>
    ''' Uploads the OutBox in two passes, photos and SSF files first, then everything else, so job
    ''' files reach the server after the files they refer to. Each uploaded file is deleted locally
    ''' and counted; the first failed upload returns False and leaves the remaining files for a
    ''' later sync. The file list is read once, so files added during the upload wait for the next
    ''' run.
    ''' </summary>
    Private Function SendOutboxToFTP() As Boolean
        Dim sFile As String
        Dim sSendFolder As String = pelritoUtils.GetMyDaldarixFolder() & "\OutBox"
        Dim sDestFolder As String = "/MobileSends"
        Dim sPPSendFolder As String = "/MobilePPSends"
        Dim sFiles() As String
        Dim bRemoveImagesAfterSend As Boolean = False
        sFiles = System.IO.Directory.GetFiles(sSendFolder)
        Dim sExt As String
        Dim sRemoteFile As String
        If pelritoUtils.GetConfigSetting("REMOVEIMAGESONSYNC") = "True" Then bRemoveImagesAfterSend = True
        For iPass As Integer = 1 To 2
            For Each sFile In sFiles
                If _bManagedGPRS Then UpdateConnectivityStatus()
                If (iPass = 1 And isAFirstPassFile(System.IO.Path.GetExtension(sFile))) Or (iPass = 2 And Not isAFirstPassFile(System.IO.Path.GetExtension(sFile))) Then
                    ' Pending-count files stay local; a job's own count file is deleted once that
                    ' job is uploaded.
                    If System.IO.Path.GetExtension(sFile).ToLower = ".unsyncd" Then Continue For
                    sRemoteFile = sDestFolder & "/" & System.IO.Path.GetFileName(sFile)
                    sExt = System.IO.Path.GetExtension(sRemoteFile).ToUpper
                    ' With the automated-server option, SSF files and the .PPJFL duplicates go to
                    ' the separate remote folder instead of the normal one.
                    If _bSendPPToAutomatedServer And (sExt = ".SSF" Or sExt = ".PPJFL") Then sRemoteFile = sPPSendFolder & "/" & System.IO.Path.GetFileName(sFile)
                    If Not myFTP.RetryedSend(sFile, sRemoteFile, False) Then
                        Return False
                    End If
                    If System.IO.Path.GetExtension(sFile).ToUpper = ".JFL" Then
                        ' Only uploaded job files feed the delivery summary, so its counts cover
                        ' what actually reached the server.
                        AddToSummary(_summmaryClasses, sFile)
                        GenerateSummaryMessage()
                    End If

                    pelritoUtils.DeleteFile(sFile)

                    If bRemoveImagesAfterSend Then
                        If System.IO.Path.GetExtension(sFile).ToUpper = ".JPG" Then
                            DeleteJobImage(sFile)
                        End If
                    End If

                    pelritoUtils.PlaySoundFile("Store.WAV")
                    _iUploadCount += 1
                    pelritoUtils.pauseForSecs(1)
                    If System.IO.Path.GetExtension(sFile).ToUpper = ".JFL" Then pelritoUtils.DeleteFile(System.IO.Path.ChangeExtension(sFile, ".unsyncd"))

                End If
            Next
        Next
        Return True

    End Function


    ''' <summary>
    ''' Normalises a form file name for comparison by removing dots and spaces and adding a "K-"
    ''' prefix; for example "FORM 1.JSN" becomes "K-FORM1JSN". Callers upper-case the name first so
    ''' the comparison ignores case.
    ''' </summary>
    Private Function mkFTPSafe(s As String) As String
        mkFTPSafe = s.Replace(".", "")
        mkFTPSafe = "K-" & mkFTPSafe.Replace(" ", "")
    End Function

    ''' <summary>
    ''' Moves one local form definition into the dated Legacy folder unless a remote file normalises
    ''' to the same name; bRemoveALL moves it regardless.
    ''' </summary>
    Private Sub RemoveifUnused(sCurrentFile As String, sRemoteFiles As List(Of String), sLegacyFolder As String, bRemoveALL As Boolean)
        Dim sCurrent As String = mkFTPSafe(System.IO.Path.GetFileName(sCurrentFile).ToUpper)
        If Not bRemoveALL Then
            For Each sExistingFile As String In sRemoteFiles
                If sCurrent = mkFTPSafe(System.IO.Path.GetFileName(sExistingFile).ToUpper) Then
                    Exit Sub
                End If
            Next
        End If
        System.IO.Directory.CreateDirectory(sLegacyFolder)

        pelritoUtils.MoveFile(sCurrentFile, sLegacyFolder)


    End Sub

    ''' <summary>
    ''' Applies RemoveifUnused to every local form definition, all sharing one Legacy folder named
    ''' from today's short date.
    ''' </summary>
    Private Sub ClearOutUnusedForms(sRemoteFiles As List(Of String), sLocalFormsFolder As String, bRemoveALL As Boolean)
        Dim sLocalFiles() As String
        sLocalFiles = System.IO.Directory.GetFiles(sLocalFormsFolder, "*.JSN")
        Dim sLegacyFolder As String = sLocalFormsFolder & "\Legacy\" & pelritoUtils.ShortReadableDate((Date.Now))

        For Each sLocalFile As String In sLocalFiles
            RemoveifUnused(sLocalFile, sRemoteFiles, sLegacyFolder, bRemoveALL)
        Next
    End Sub

    ''' <summary>
    ''' When the server offers a form package, loose form definitions in the same list are dropped
    ''' from it because the package supplies them.
    ''' </summary>
    Private Sub IgnoreUnNecessaryFiles(sfiles As List(Of String))
        Dim bHasFormPackage As Boolean = False
        For Each sFile As String In sfiles
            If sFile.ToUpper.Contains("FORMPACKAGE.ZSN") Then bHasFormPackage = True
        Next
        If Not bHasFormPackage Then Exit Sub

        Dim ix As Integer = 0
        Do While ix < sfiles.Count
            Dim sFile As String = sfiles(ix)
            If sFile.ToUpper.Contains(".JSN") Then
                sfiles.RemoveAt(ix)
                ' Stepping back one index cancels the increment below, so the item that shifted
                ' into the removed slot is checked too.
                ix = ix - 1
            End If
            ix += 1
        Loop
    End Sub

    ''' <summary>
    ''' Brings the local Forms folder in line with the server's. Server and local audit files are
    ''' compared first, and equal audits skip all downloads. Otherwise local forms no longer on the
    ''' server are moved to Legacy, all listed files are downloaded, and a form package, if any,
    ''' replaces every loose form. The server audit becomes the local audit only at the end, so a
    ''' failure part way causes a full check next time.
    ''' </summary>
    Private Function RetreiveFormsFromFTP() As Boolean
        Dim sFTPFromFolder As String = "\Forms"
        Dim sLocalToFolder As String = pelritoUtils.GetMyDaldarixFolder() & "\Forms"
        Dim sFiles As List(Of String) = myFTP.GetFileList(sFTPFromFolder)
        ' A missing remote forms folder or audit file is not treated as a failure, so the sync
        ' carries on to the next stage.
        If sFiles Is Nothing Then
            UpdateStatus("No Forms Folder")
            pelritoUtils.pauseForSecs(3)
            Return True
        End If
        IgnoreUnNecessaryFiles(sFiles)
        Dim sServerAuditFile As String = sLocalToFolder & "\ServerAudit.txt"
        Dim sRemoteAudit As String = sFTPFromFolder & "\Audit.txt"
        If Not myFTP.RetrieveFromFTP(sRemoteAudit, sServerAuditFile, False) Then
            UpdateStatus("No Audit File")
            pelritoUtils.pauseForSecs(3)
            Return True
        End If
        Dim sServerAudit As String = pelritoUtils.ReadCompleteFile(sServerAuditFile)
        Dim sLocIdAuditFile As String = sLocalToFolder & "\Audit.txt"
        Dim sLocalAudit As String = pelritoUtils.ReadCompleteFile(sLocIdAuditFile)
        If sServerAudit = sLocalAudit Then
            UpdateStatus("All forms OK")
            pelritoUtils.pauseForSecs(1)
            Return True
        End If
        ClearOutUnusedForms(sFiles, sLocalToFolder, False)

        For Each sFile As String In sFiles
            If sFile.ToUpper.Contains("AUDIT.TXT") Then
                Continue For
            End If
            ' A failed download returns False, which keeps the state machine on this stage for a
            ' retry.
            If Not myFTP.RetryedRetrieve(sFile, sLocalToFolder & "\" & System.IO.Path.GetFileName(sFile), False) Then Return False
        Next
        Dim sFormPackage As String = sLocalToFolder & "\FormPackage.ZSN"
        If System.IO.File.Exists(sFormPackage) Then
            ClearOutUnusedForms(sFiles, sLocalToFolder, True)
            UnZipFormPackage(sFormPackage)
        End If
        RefreshChildList(sLocalToFolder)
        System.IO.File.Copy(sServerAuditFile, sLocIdAuditFile, True)
        pelritoUtils.DeleteFile(sServerAuditFile)
        Return True
    End Function

    ''' <summary>
    ''' Turns commas inside double-quoted fields into semicolons and then drops the quotes so a
    ''' plain comma split works, for example `a,"b,c",d` becomes `a,b;c,d`. Each replacement keeps
    ''' the string length, so the index loop stays in step.
    ''' </summary>
    Private Function ReplaceQuotedFields(sLine As String) As String
        Dim bInside As Boolean = False
        For ix As Integer = 0 To sLine.Length - 1
            If sLine.Substring(ix, 1) = """" Then
                bInside = Not bInside
            Else
                If bInside And sLine.Substring(ix, 1) = "," Then sLine = sLine.Substring(0, ix) & ";" & sLine.Substring(ix + 1)
            End If
        Next
        Return sLine.Replace("""", "")
    End Function

    ''' <summary>
    ''' Looks up a plot in the deeds CSV and returns its fields from the fifth column on as
    ''' `D_&lt;header&gt;:"value"` pairs joined by commas. The key is the first column, or columns 2
    ''' to 4 joined with "/" when the first is empty. Every matching row is appended, a missing file
    ''' gives an empty string, and a row longer than the header stops at the last header column.
    ''' </summary>
    Private Function GetDeedInfo(sFindPlotID As String, sDeedCSV As String) As String
        Dim sResult As String = ""
        If Not System.IO.File.Exists(sDeedCSV) Then Return sResult
        Dim myReader As New IO.StreamReader(sDeedCSV)
        Dim sLine As String
        Dim sFields() As String = Nothing
        Dim sPlotWal As String
        Dim sFlds() As String
        Do
            sLine = myReader.ReadLine
            If sLine Is Nothing Then Exit Do

            If sLine.Contains("""") Then sLine = ReplaceQuotedFields(sLine)
            If sFields Is Nothing Then
                sFields = sLine.Split(",")
            Else
                sFlds = sLine.Split(",")
                sPlotWal = sFlds(0)
                If sPlotWal = "" Then sPlotWal = sFlds(1) & "/" & sFlds(2) & "/" & sFlds(3)
                If sPlotWal = sFindPlotID Then
                    For ix As Integer = 4 To sFlds.Length - 1
                        Try
                            sResult &= ",D_" & sFields(ix) & ":""" & sFlds(ix) & """"
                        Catch ex As Exception
                            Exit For
                        End Try
                    Next
                End If
            End If
        Loop
        myReader.Close()
        Return sResult.Trim(",")
    End Function

    ''' <summary>
    ''' Ordinal label for extra burials in one plot: 1 gives "2nd", 2 gives "3rd" and 3 gives "4th".
    ''' </summary>
    Private Function mkPrefixString(iExtras As Integer) As String
        If iExtras = 1 Then Return "2nd"
        If iExtras = 2 Then Return "3rd"
        Return (iExtras + 1).ToString & "th"
    End Function

    ''' <summary>
    ''' Builds a job file from the LANVIVAN burial records CSV in a job folder, one PLOT feature per
    ''' plot with a placeholder point geometry. Consecutive rows with the same plot id are folded
    ''' into that feature as "2nd", "3rd" and so on burial fields, and matching deed fields are
    ''' appended. Nothing is written when the burials CSV is absent.
    ''' </summary>
    Private Function ConvertLANVIVANCSVtoJFL(sFolder As String) As Boolean
        UpdateStatus("From Lanvivan CSV")
        pelritoUtils.pauseForSecs(1)

        Dim sJFL As String = sFolder & "\" & System.IO.Path.GetFileName(sFolder) & ".JFL"
        Dim sBurialsCSV As String = sFolder & "\" & System.IO.Path.GetFileName(sFolder) & "_burialrecords.CSV"
        Dim sDeedCSV As String = sFolder & "\" & System.IO.Path.GetFileName(sFolder) & "_deeds.CSV"

        Dim sLanviVanFields() As String = Nothing
        Dim sLine As String
        Dim sFeatureLine As String
        Dim sPlotID As String
        Dim sFlds() As String
        Dim sLastPlot As String
        Dim sAddFeature As String
        Dim iextrasCount As Integer
        Dim sDeedInfo As String
        Dim sExtraBurials As String

        If System.IO.File.Exists(sBurialsCSV) Then
            Dim myReader As New System.IO.StreamReader(sBurialsCSV)
            Dim myWriter As New System.IO.StreamWriter(sJFL)
            sLanviVanFields = Nothing
            sLastPlot = ""
            sFeatureLine = ""
            iextrasCount = 0
            Try
                Do
                    sLine = myReader.ReadLine()
                    If sLine Is Nothing Then Exit Do
                    If sLanviVanFields Is Nothing Then
                        sLanviVanFields = sLine.Split(",")
                    Else
                        ' Rows of 16 characters or fewer, or with 16 or fewer characters besides
                        ' commas, are treated as empty and skipped.
                        If sLine.Length > 16 And sLine.Replace(",", "").Length > 16 Then
                            If sLine.Contains("""") Then sLine = ReplaceQuotedFields(sLine)
                            sFlds = sLine.Split(",")
                            sPlotID = sFlds(0)
                            ' Without a plot id in the first column the id is built from columns 2
                            ' to 4 joined with "~"; all three empty gives "~~", which is skipped.
                            If sPlotID = "" Then sPlotID = sFlds(1) & "~" & sFlds(2) & "~" & sFlds(3)
                            If sPlotID = "~~" Then Continue Do
                            ' Only rows that directly follow a row of the same plot are merged, so
                            ' the CSV needs to be grouped by plot.
                            If sPlotID = sLastPlot Then ' if generate new line for Plot
                                sAddFeature = ""
                                iextrasCount += 1
                                sExtraBurials = mkPrefixString(iextrasCount)
                                ' Extra burials copy only columns 12, 7, 6, 8 and 9, each labelled
                                ' with the ordinal and the header name.
                                sAddFeature &= sExtraBurials & " " & sLanviVanFields(11) & ":""" & sFlds(11) & ""","
                                sAddFeature &= sExtraBurials & " " & sLanviVanFields(6) & ":""" & sFlds(6) & ""","
                                sAddFeature &= sExtraBurials & " " & sLanviVanFields(5) & ":""" & sFlds(5) & ""","
                                sAddFeature &= sExtraBurials & " " & sLanviVanFields(7) & ":""" & sFlds(7) & ""","
                                sAddFeature &= sExtraBurials & " " & sLanviVanFields(8) & ":""" & sFlds(8) & """"
                                sFeatureLine &= "," & sAddFeature
                            Else
                                ' The previous plot's feature is written only when a new plot
                                ' starts; the last one is flushed after the loop.
                                If sFeatureLine <> "" Then myWriter.WriteLine("{" & sFeatureLine & "},")
                                sFeatureLine = "_CLASS:""PLOT"",_FOID:""" & sPlotID & """,_GEOM:""POINT(0 0)"",_STYLE:""Yellow,1"""
                                For ix As Integer = 1 To sFlds.Length - 1
                                    Try
                                        If sLanviVanFields(ix) <> "" Then
                                            sFeatureLine &= "," & sLanviVanFields(ix) & ":""" & sFlds(ix) & """"
                                        End If
                                    Catch
                                        ' A row with more columns than the header abandons that
                                        ' feature's fields.
                                        sFeatureLine = ""
                                        Exit For ' something wrong with CSV file
                                    End Try
                                Next
                                sLastPlot = sPlotID
                                iextrasCount = 0
                                sDeedInfo = GetDeedInfo(sPlotID, sDeedCSV)
                                If sDeedInfo <> "" Then
                                    sFeatureLine &= "," & sDeedInfo
                                End If
                            End If
                        End If
                    End If
                Loop
                If sFeatureLine <> "" Then myWriter.WriteLine("{" & sFeatureLine & "},")
            Finally
                myReader.Close()
                myWriter.Close()
            End Try
        End If

    End Function

    ''' <summary>
    ''' Converts a plain CSV into a job file beside it, one PLOT feature per non-empty row keyed by
    ''' the first column, with a placeholder point geometry and one field per header column. A row
    ''' longer than the header is dropped.
    ''' </summary>
    Private Function ConvertCSVtoJFL(sCSV As String) As Boolean
        UpdateStatus("From CSV")
        pelritoUtils.pauseForSecs(1)
        Dim sJFL As String = System.IO.Path.ChangeExtension(sCSV, ".JFL")

        Dim myReader As New System.IO.StreamReader(sCSV)
        Dim myWriter As New System.IO.StreamWriter(sJFL)
        Dim sLanviVanFields() As String = Nothing
        Do
            Dim sLine As String = myReader.ReadLine()
            If sLine Is Nothing Then Exit Do
            If sLanviVanFields Is Nothing Then
                sLanviVanFields = sLine.Split(",")
            Else
                If sLine <> "" Then
                    Dim sFlds() As String = sLine.Split(",")
                    Dim sFeatureLine As String = "{_CLASS:""PLOT"",_FOID:""" & sFlds(0) & """,_GEOM:""POINT(0 0)"",_STYLE:""Green,112"""
                    For ix As Integer = 1 To sFlds.Length - 1
                        Try
                            sFeatureLine &= "," & sLanviVanFields(ix) & ":""" & sFlds(ix) & """"
                        Catch
                            sFeatureLine = ""
                            Exit For ' something wrong with CSV file
                        End Try
                    Next
                    If sFeatureLine <> "" Then
                        sFeatureLine &= "},"
                        myWriter.WriteLine(sFeatureLine)
                    End If
                End If
            End If
        Loop
        myReader.Close()
        myWriter.Close()
    End Function

    ''' <summary>
    ''' Writes one CSV row for a feature, one value per name in sHeader. E, N and Z come from a
    ''' POINT geometry, or stay 0 for other geometry; Lat, Lng and Alt are transformed from them
    ''' only when lat/long export is on. _CLASS is upper-cased, placeholder dates are blanked, photo
    ''' lists lose the space after commas, and values still containing commas are quoted. The
    ''' trailing comma is trimmed, so empty last fields shrink the row.
    ''' </summary>
    Private Sub OutputCSVline(sw As System.IO.StreamWriter, sJSON As String, sHeader As String)
        Dim sLine As String = ""
        Dim sFields() As String = sHeader.Split(",")
        Dim bUpCaseClass As Boolean = True
        Dim sGeom As String = pelritoUtils.ExtractJSONfield("_GEOM", sJSON)
        Dim enz As New pelritoMaths.dPT3d(0, 0, 0)
        Dim ll As New pelritoMaths.dPT3d(0, 0, 0)
        If sGeom.StartsWith("POINT") Then enz = pelritoMaths.WKTtoPT(sGeom)
        If _bExportLatLng Then ENtoLatLng(enz, ll.Y, ll.X, ll.Z)
        For Each sField As String In sFields
            Dim sVal As String = pelritoUtils.ExtractJSONfield(sField, sJSON)
            If sField = "E" Then
                sLine &= enz.X.ToString("0.000") & ","
            Else
                If sField = "N" Then
                    sLine &= enz.Y.ToString("0.000") & ","
                Else
                    If sField = "Z" Then
                        sLine &= enz.Z.ToString("0.000") & ","
                    Else
                        If sField = "Lat" Then
                            sLine &= ll.Y.ToString("0.00000000") & ","
                        Else
                            If sField = "Lng" Then
                                sLine &= ll.X.ToString("0.00000000") & ","
                            Else
                                If sField = "Alt" Then
                                    sLine &= ll.Z.ToString("0.000") & ","
                                Else
                                    If sField = "Geometry" Then
                                        If sGeom.StartsWith("POINT") Then sLine &= "Point,"
                                    Else
                                        If (sField.ToUpper = "_CLASS") Then
                                            If bUpCaseClass Then sVal = sVal.ToUpper
                                            sLine &= sVal & ","
                                        Else
                                            sHeader &= sField & ","
                                            If sVal = "01/01/0001" Or sVal = "dd/mm/yyyy" Then sVal = ""
                                            If sVal.Contains(".JPG") Then sVal = sVal.Replace(", ", ",")
                                            If sVal.Contains(",") Then sVal = """" & sVal & """"
                                            sLine &= sVal & ","
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next
        sw.WriteLine(sLine.Trim(","))
    End Sub

    ''' <summary>
    ''' Derives a CSV header from the last line of the given class in the job file: its field names,
    ''' with _GEOM expanded to coordinate columns and _STYLE dropped. Returns an empty string when
    ''' the class does not occur.
    ''' </summary>
    Private Function GenerateHeader(sNewClass As String, sJFL As String) As String
        Dim sHeader As String = ""
        Dim myReader As New System.IO.StreamReader(sJFL)
        Dim sLine As String
        Dim sClass As String
        Dim sclassJSON As String = ""
        Do
            sLine = myReader.ReadLine()
            If sLine Is Nothing Then Exit Do
            sClass = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
            If sClass = sNewClass Then sclassJSON = sLine
        Loop
        myReader.Close()
        If sclassJSON = "" Then Return ""
        Dim sFields As List(Of String) = pelritoUtils.ExtractJSONFieldNames(sclassJSON)
        For Each sField In sFields
            sHeader &= sField & ","
        Next
        If Not _bExportLatLng Then
            ' The replacement relies on the trailing comma each name still has before the final
            ' trim, so a _GEOM in the last position is also expanded.
            sHeader = sHeader.Replace("_GEOM,", "E,N,Z,")
        Else
            sHeader = sHeader.Replace("_GEOM,", "Lat,Lng,Alt,")
        End If

        sHeader = sHeader.Replace("_STYLE,", "")
        Return sHeader.Trim(",")
    End Function

    ''' <summary>
    ''' Writes the whole job as one CSV sheet beside it. A header row is written each time the class
    ''' changes from the previous line, so grouped features share one header and interleaved classes
    ''' repeat it; lines without a class are skipped.
    ''' </summary>
    Private Function ConvertJFLtoLanviVanCSV(sJFL As String) As Boolean
        UpdateStatus("To CSV")
        pelritoUtils.pauseForSecs(1)
        If Not System.IO.File.Exists(sJFL) Then Return False
        Dim sCSV As String = System.IO.Path.ChangeExtension(sJFL, ".CSV")
        Dim myReader As New System.IO.StreamReader(sJFL)
        Dim myWriter As New System.IO.StreamWriter(sCSV)
        Dim sLine As String
        Dim sClass As String
        If pelritoUtils.GetConfigSetting("EXPORTLATLNG") = "True" Then _bExportLatLng = True
        Dim sLastClass As String = ""
        Dim sHDR As String = ""
        Do
            sLine = myReader.ReadLine()
            If sLine Is Nothing Then Exit Do
            sClass = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
            If sClass = "" Then Continue Do

            Dim bNewClass As Boolean = False
            If sLastClass <> sClass Then 'lanvivan always combine into single sheet
                sHDR = GenerateHeader(sClass, sJFL)
                If sHDR <> "" Then myWriter.WriteLine(sHDR)
            End If
            If sHDR <> "" Then OutputCSVline(myWriter, sLine, sHDR)

            sLastClass = sClass
        Loop
        myReader.Close()
        myWriter.Close()
        UpdateStatus("CSV Complete")
        pelritoUtils.pauseForSecs(1)
    End Function

    ''' <summary>
    ''' Lists the distinct classes in a job in order of first appearance, comparing
    ''' case-insensitively and keeping the first spelling seen.
    ''' </summary>
    Function ExtractClassList(sJFL As String) As List(Of String)
        Dim sResult As New List(Of String)
        Dim myReader As New System.IO.StreamReader(sJFL)
        Dim sLine As String
        Dim sClass As String
        Do
            sLine = myReader.ReadLine()
            If sLine Is Nothing Then Exit Do
            sClass = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
            If sClass <> "" Then
                Dim bInList As Boolean = False
                For Each sExistingClass As String In sResult
                    If sExistingClass.ToUpper = sClass.ToUpper Then bInList = True
                Next
                If Not bInList Then sResult.Add(sClass)
            End If
        Loop
        myReader.Close()
        Return sResult
    End Function

    ''' <summary>
    ''' Picks the CSV layout for a class. A template file named after the class in the forms
    ''' Templates folder gives the header from its first line and the fields to output from its
    ''' second, or reuses the header when only one line exists. Without a template both come from
    ''' the feature's own field names. Always returns True.
    ''' </summary>
    Private Function CheckForWellDefinedTemplate(sClass As String, sFullJSON As String, ByRef sCSVHeaderLine As String, ByRef sCSVDefined As String) As Boolean
        Dim sTemplateFile As String = pelritoUtils.GetMyDaldarixFormsFolder & "\Templates\" & sClass & ".CSV"
        sCSVHeaderLine = ""
        sCSVDefined = ""
        If System.IO.File.Exists(sTemplateFile) Then
            Dim sFields As List(Of String) = pelritoUtils.ReadAllLines(sTemplateFile)
            If sFields.Count > 0 Then sCSVHeaderLine = sFields(0)
            If sFields.Count > 1 Then
                sCSVDefined = sFields(1)
            Else
                sCSVDefined = sCSVHeaderLine
            End If
        End If
        If sCSVHeaderLine = "" Then
            Dim sJSONFields As List(Of String) = pelritoUtils.ExtractJSONFieldNames(sFullJSON)
            For Each sField In sJSONFields
                sCSVHeaderLine &= sField & ","
            Next
            sCSVHeaderLine = sCSVHeaderLine.Trim(",")
            If Not _bExportLatLng Then
                sCSVHeaderLine = sCSVHeaderLine.Replace("_GEOM,", "E,N,Z,")
            Else
                sCSVHeaderLine = sCSVHeaderLine.Replace("_GEOM,", "Lat,Lng,Alt,")
            End If
            sCSVHeaderLine = sCSVHeaderLine.Replace("_STYLE,", "")
        End If
        If sCSVDefined = "" Then sCSVDefined = sCSVHeaderLine
        Return True
    End Function

    ''' <summary>
    ''' Writes a standard CSV with one section per class: the reader is rewound for each class, the
    ''' first matching feature sets the header from CheckForWellDefinedTemplate, and a blank line
    ''' separates sections. The output goes beside the job unless sExportCSV names another file, and
    ''' a result under 10 bytes is deleted.
    ''' </summary>
    Private Function ConvertJFLtoCSV(sJFL As String, Optional sExportCSV As String = "") As Boolean
        UpdateStatus("To Standard CSV")
        pelritoUtils.pauseForSecs(1)
        If Not System.IO.File.Exists(sJFL) Then Return False

        Dim sClassList As List(Of String) = ExtractClassList(sJFL)

        Dim sCSV As String = System.IO.Path.ChangeExtension(sJFL, ".CSV")
        If sExportCSV <> "" Then sCSV = sExportCSV
        Dim myReader As New System.IO.StreamReader(sJFL)
        Dim myWriter As New System.IO.StreamWriter(sCSV)
        Dim sLine As String
        Dim sClass As String
        Dim bFirstLine As Boolean
        If pelritoUtils.GetConfigSetting("EXPORTLATLNG") = "True" Then _bExportLatLng = True
        For Each sClassSearch As String In sClassList
            myReader.BaseStream.Seek(0, IO.SeekOrigin.Begin)
            Dim sHDR As String = ""
            Dim sCSVDefinedFields As String = ""
            Do
                sLine = myReader.ReadLine()
                If sLine Is Nothing Then Exit Do
                sClass = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
                If sClass = sClassSearch Then
                    bFirstLine = False
                    If sHDR = "" Then
                        CheckForWellDefinedTemplate(sClass, sLine, sHDR, sCSVDefinedFields)
                        If sHDR <> "" Then myWriter.WriteLine(sHDR)
                    End If
                    If sHDR <> "" Then OutputCSVline(myWriter, sLine, sCSVDefinedFields)
                End If
            Loop
            myWriter.WriteLine("")
        Next
        myReader.Close()
        myWriter.Close()
        If pelritoUtils.GetFileLength(sCSV) < 10 Then pelritoUtils.DeleteFile(sCSV)
        UpdateStatus("CSV Complete")
        pelritoUtils.pauseForSecs(1)
    End Function

    ''' <summary>
    ''' Drops the first path segment after a leading "\", so "\Top\Town\a.grp" becomes
    ''' "\Town\a.grp"; paths without a second "\" are returned unchanged.
    ''' </summary>
    Private Function RemoveTopLevelFolder(sFile As String) As String
        Dim iPos As Integer = sFile.IndexOf("\", 1)
        If iPos > 0 Then
            sFile = sFile.Substring(iPos)
        End If
        Return sFile
    End Function

    ''' <summary>
    ''' Clears cached vector and map image files from the temp folder so maps are redrawn from the
    ''' newly synced data.
    ''' </summary>
    Private Sub ClearTempCache()
        pelritoUtils.DeleteFiles(pelritoUtils.GetTempFolder() & "\Vector", "*.PMM")
        pelritoUtils.DeleteFiles(pelritoUtils.GetTempFolder() & "\K-Maps", "*.JPG")
    End Sub

    ''' <summary>
    ''' Mirrors the remote mapping tree into the device mapping folder. Each list entry is
    ''' "path=size"; a file is downloaded only when the local length differs, unless MAPSYNCFOLDER
    ''' is set, which narrows the source to that subfolder and forces every file to be fetched. The
    ''' source's top folder is removed from destination paths, plus one more level with
    ''' MAPSYNCFOLDER.
    ''' </summary>
    Private Function RetreiveMapsFromFTP() As Boolean
        Dim sMappingMaster As String = "\OS DATA"
        Dim sSpecialMapSyncFolder As String = pelritoUtils.GetConfigSetting("MAPSYNCFOLDER")
        Dim bForceRefresh As Boolean = False
        If sSpecialMapSyncFolder <> "" Then
            sMappingMaster &= "\" & sSpecialMapSyncFolder
            bForceRefresh = True
        End If
        Dim sMappingMobile As String
        ' Remembers that map sync is on for the next run.
        pelritoUtils.SetConfigSetting("MapSync", "On")

        ClearTempCache()
        sMappingMobile = pelritoUtils.GetMyMappingMobileFolder()
        Dim oFilesFromFTP As New System.Collections.Generic.List(Of String)
        pelritoUtils.pauseForSecs(1)
        Dim bSuccess As Boolean = myFTP.GetRecursiveFileList(sMappingMaster, oFilesFromFTP)

        If oFilesFromFTP Is Nothing Then
            UpdateStatus("No Maps")
            pelritoUtils.pauseForSecs(1)
            Return True
        End If
        _MapsToDownload = oFilesFromFTP.Count
        If _MapsToDownload = 0 Then
            UpdateStatus("0 Mapping Files")
            pelritoUtils.pauseForSecs(1)
            Return True
        End If
        ResetSetProgressBarMax()

        Dim iFileSize As Int32
        For Each sFileRecord As String In oFilesFromFTP
            iFileSize = pelritoUtils.getCSVFieldI(1, sFileRecord, "=")
            Dim sFromFTP As String = pelritoUtils.getCSVField(0, sFileRecord, "=")
            Dim sDestFile As String = RemoveTopLevelFolder(sFromFTP)
            If sSpecialMapSyncFolder <> "" Then
                sDestFile = RemoveTopLevelFolder(sDestFile)
            End If
            sDestFile = sMappingMobile & sDestFile
            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sDestFile))
            If bForceRefresh Or (pelritoUtils.GetFileLength(sDestFile) <> iFileSize) Then
                UpdateStatus("#Retrieving " & System.IO.Path.GetFileName(sDestFile))
                ' Stops at the first failed download and returns False; the state machine moves on
                ' regardless.
                If Not myFTP.RetryedRetrieve(sFromFTP, sDestFile, bForceRefresh) Then Return False
            Else
                UpdateStatus("#Skipping " & System.IO.Path.GetFileName(sDestFile))
            End If
            _iMapsDownloadCount += 1
            pelritoUtils.pauseForSecs(0.1)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Unpacks every .ZFL assignment package found in the inbox.
    ''' </summary>
    Private Sub UnzipAnyAssignment()
        Dim sZIPs() As String
        Dim sInboxfolder As String = pelritoUtils.GetMyDaldarixFolder() & "\inbox"
        sZIPs = System.IO.Directory.GetFiles(sInboxfolder, "*.ZFL")
        Dim sZIP As String
        For Each sZIP In sZIPs
            sZIP = UnzipAssignment(sZIP)
        Next
    End Sub

    ''' <summary>
    ''' Installs every map zip found in the inbox and deletes each zip afterwards.
    ''' </summary>
    Private Sub UnzipMapsSent()
        Dim sZIPs() As String
        Dim sInboxfolder As String = pelritoUtils.GetMyDaldarixFolder() & "\inbox"
        sZIPs = System.IO.Directory.GetFiles(sInboxfolder, "*.ZIP")
        Dim sZIP As String
        For Each sZIP In sZIPs
            ExplodeZipIntoCorrectLocation(sZIP, True)
        Next
    End Sub

    ''' <summary>
    ''' Downloads everything in the user's remote folder, named by the USERNAME setting, and routes
    ''' each file by type. Job files go into their own job folder, burial and deed CSVs into a
    ''' shared folder named without those suffixes ("Town_burialrecords.CSV" → "Town"), other CSVs
    ''' into their own folder for conversion, and anything else into the inbox. Returns False on the
    ''' first failure, leaving the stage to be retried.
    ''' </summary>
    Private Function RetreiveMyInboxFromFTP() As Boolean
        Dim sFTPFromFolder As String = pelritoUtils.GetConfigSetting("USERNAME")
        Dim sLanviVanCSVfolder As String = ""
        Dim sFiles As List(Of String)
        Try
            sFiles = myFTP.GetFileList(sFTPFromFolder)

            If sFiles Is Nothing Then
                UpdateStatus("No Assignments")
                pelritoUtils.pauseForSecs(1)
                Return True
            End If
            _FilesToDownload = sFiles.Count
            If _FilesToDownload = 0 Then
                UpdateStatus("0 Assignments")
                pelritoUtils.pauseForSecs(1)
                Return True
            End If
            ResetSetProgressBarMax()
            Dim sRemoteFile As String
            Dim sLocalFile As String
            For Each sRemoteFile In sFiles
                If _bManagedGPRS Then UpdateConnectivityStatus()
                sLocalFile = ""
                Dim sDestFolder As String
                Dim sCSVtoConvert As String = ""

                If System.IO.Path.GetExtension(sRemoteFile).ToUpper = ".JFL" Then
                    sDestFolder = pelritoUtils.GetMyJobDataFolder() & "\" & System.IO.Path.GetFileNameWithoutExtension(sRemoteFile)
                    System.IO.Directory.CreateDirectory(sDestFolder)
                    sLocalFile = sDestFolder & "\" & System.IO.Path.GetFileName(sRemoteFile)
                ElseIf System.IO.Path.GetExtension(sRemoteFile).ToUpper = ".CSV" Then
                    Dim sSubFolder As String = ""
                    If sRemoteFile.ToLower.Contains("_burial") Or sRemoteFile.ToLower.Contains("_deeds") Then
                        sSubFolder = pelritoUtils.GetMyJobDataFolder() & "\" & System.IO.Path.GetFileNameWithoutExtension(sRemoteFile).Replace("_burialrecords", "").Replace("_deeds", "")
                        sLanviVanCSVfolder = sSubFolder
                    Else
                        sSubFolder = pelritoUtils.GetMyJobDataFolder() & "\" & System.IO.Path.GetFileNameWithoutExtension(sRemoteFile)
                        sCSVtoConvert = sSubFolder & "\" & System.IO.Path.GetFileName(sRemoteFile)
                    End If
                    System.IO.Directory.CreateDirectory(sSubFolder)
                    sLocalFile = sSubFolder & "\" & System.IO.Path.GetFileName(sRemoteFile)

                Else
                    sDestFolder = pelritoUtils.GetMyDaldarixFolder() & "\inbox"
                    System.IO.Directory.CreateDirectory(sDestFolder)
                    sLocalFile = sDestFolder & "\" & System.IO.Path.GetFileName(sRemoteFile)
                End If
                ' Only existing job files prompt; answering No saves the download under a unique
                ' name instead of replacing local work.
                If System.IO.File.Exists(sLocalFile) And System.IO.Path.GetExtension(sLocalFile).ToUpper = ".JFL" Then
                    Dim sMsg As String = "WARNING! - File " & System.IO.Path.GetFileName(sLocalFile) & " already exists - do you want to overwrite ? " & System.Environment.NewLine & System.Environment.NewLine & "If you continue, you may lose data"
                    If MessageBox.Show(sMsg, "K-Sync", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1) <> Windows.Forms.DialogResult.Yes Then
                        sLocalFile = pelritoUtils.MkUnique(sLocalFile)
                    End If
                End If
                If Not myFTP.RetrieveFromFTP(sRemoteFile, sLocalFile, True) Then
                    Return False
                End If
                If sCSVtoConvert <> "" Then ConvertCSVtoJFL(sCSVtoConvert)

                _iDownloadCount += 1

            Next
            ' The LANVIVAN conversion runs once after all files arrive, so both the burial and
            ' deed CSVs are present; it uses the folder of the last such CSV seen.
            If sLanviVanCSVfolder <> "" Then ConvertLANVIVANCSVtoJFL(sLanviVanCSVfolder)

        Catch ex As Exception
            UpdateStatus("GetErr:" & ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Fetches shared files from the GlobalSync folder into the inbox when the remote length is
    ''' positive and differs from the local copy, then installs them by type. ILU files are copied
    ''' to Forms, zips are installed as maps, and the company config and NMEA settings files replace
    ''' their copies in the data folder. Unchanged files are not processed again.
    ''' </summary>
    Private Function RetreiveGlobalSyncFromFTP() As Boolean
        Dim iLength As Int32
        Dim sLocal As String
        Dim sSubFolder As String
        Try
            Dim sFiles As List(Of String) = myFTP.GetFileList("\GlobalSync")
            If sFiles Is Nothing Then Return True
            If sFiles.Count = 0 Then Return True
            For Each sRemoteFile In sFiles
                sLocal = pelritoUtils.GetMyDaldarixFolder() & "\inbox"
                System.IO.Directory.CreateDirectory(sLocal)
                sLocal &= "\" & System.IO.Path.GetFileName(sRemoteFile)


                iLength = myFTP.GetFileLength(sRemoteFile)
                If iLength > 0 Then
                    If iLength <> pelritoUtils.GetFileLength(sLocal) Then
                        If Not myFTP.RetrieveFromFTP(sRemoteFile, sLocal, False) Then
                            Return False
                        End If
                        If System.IO.Path.GetExtension(sLocal).ToUpper = ".ILU" Then
                            sSubFolder = pelritoUtils.GetMyDaldarixFolder() & "\Forms"
                            pelritoUtils.CopyFile(sLocal, sSubFolder & "\" & System.IO.Path.GetFileName(sLocal))
                        Else
                            If System.IO.Path.GetExtension(sLocal).ToUpper = ".ZIP" Then
                                ' Deleting the zip after install makes the local length 0, so the
                                ' next sync downloads and installs it again.
                                ExplodeZipIntoCorrectLocation(sLocal, True)
                            Else
                                If System.IO.Path.GetFileName(sLocal).ToUpper = "K-COMPANYCONFIG.TXT" Then
                                    pelritoUtils.CopyFile(sLocal, pelritoUtils.GetMyDaldarixFolder() & "\K-CompanyConfig.txt")
                                Else
                                    If System.IO.Path.GetFileName(sLocal).ToUpper = "K-NMEASETTINGS.TXT" Then
                                        pelritoUtils.CopyFile(sLocal, pelritoUtils.GetMyDaldarixFolder() & "\K-NMEAsettings.txt")
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

            Next
            Return True
        Catch ex As Exception
            UpdateStatus("GetErr:" & ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Puts a map first in the overlay draw order. Each requested level n maps to overlay zoom
    ''' levels 2n-1 and 2n, so "3,4" selects LEVEL5 to LEVEL8. The map is removed from all ten level
    ''' lists and re-inserted at the front only for the selected ones, and it is also moved to the
    ''' front of MASTERORDER.
    ''' </summary>
    Private Sub ApplyLevelsToOverlay(sMapName As String, sMapLevelDef As String)
        Dim sOverlay As String = pelritoUtils.GetMyDaldarixFolder() & "\K-Overlay.txt"
        Dim sLevels As List(Of String) = sMapLevelDef.Split(",").ToList
        Dim iLevel As Integer
        Dim listSearchLevels As New List(Of String)
        Dim sSearchLevel As String
        For Each sLevel As String In sLevels
            iLevel = pelritoUtils.ToInt(sLevel)
            listSearchLevels.Add((iLevel * 2 - 1).ToString)
            listSearchLevels.Add((iLevel * 2).ToString)
        Next
        For ix As Integer = 1 To 10 'cycle through all possible zoom levels in overlay
            sSearchLevel = "LEVEL" & ix
            Dim sLevelMaps As String = pelritoUtils.GetSetting(sSearchLevel, sOverlay, -1)
            Dim bInPlace As Boolean = False
            If listSearchLevels.Contains(ix.ToString) Then
                bInPlace = True
            End If
            Dim sMapList As List(Of String) = sLevelMaps.Split(",").ToList
            sMapList.Remove(sMapName)
            If bInPlace Then
                sMapList.Insert(0, sMapName)
            End If
            Dim sNewLevelVal As String = ""
            For Each sMap As String In sMapList
                sNewLevelVal &= sMap & ","
            Next
            sNewLevelVal = sNewLevelVal.Trim(",")
            pelritoUtils.SetSetting(sSearchLevel, sNewLevelVal, sOverlay)
        Next
        Dim sMasterOrder As String = pelritoUtils.GetSetting("MASTERORDER", sOverlay, -1)
        Dim sMasterList As List(Of String) = sMasterOrder.Split(",").ToList
        sMasterList.Remove(sMapName)
        sMasterList.Insert(0, sMapName)
        Dim sNewMasterOrder As String = ""
        For Each sMap As String In sMasterList
            sNewMasterOrder &= sMap & ","
        Next
        sNewMasterOrder = sNewMasterOrder.Trim(",")
        pelritoUtils.SetSetting("MASTERORDER", sNewMasterOrder, sOverlay)
    End Sub

    ''' <summary>
    ''' Downloads a managed map zip into ManagedMaps and installs it when the remote length is
    ''' positive and differs from the local copy. The zip is kept, so its length lets later syncs
    ''' skip an unchanged map.
    ''' </summary>
    Private Sub DownloadIfNeeded(sMapName As String)
        Dim sLocalDestFile As String
        sLocalDestFile = pelritoUtils.GetMyDaldarixFolder() & "\ManagedMaps\" & sMapName & ".ZIP"
        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sLocalDestFile))
        Dim srecordSource As String = "/ManagedMaps/" & sMapName & ".ZIP"
        Dim iLength As Int32 = myFTP.GetFileLength(srecordSource)
        If iLength <= 0 Then Exit Sub
        If iLength <> pelritoUtils.GetFileLength(sLocalDestFile) Then
            If Not myFTP.RetrieveFromFTP(srecordSource, sLocalDestFile, False) Then Exit Sub
            ExplodeZipIntoCorrectLocation(sLocalDestFile, False)
        End If
    End Sub

    ''' <summary>
    ''' Removes a map's files from its "name\name" folder, the layout used for GRP maps, and then
    ''' tries to delete that folder and its parent; either stays if other files remain.
    ''' </summary>
    Private Sub DeleteMapFromDevice(sMapName As String)
        Dim sDeleteFolder As String = pelritoUtils.GetMyMappingMobileFolder() & "\" & sMapName & "\" & sMapName
        If Not System.IO.Directory.Exists(sDeleteFolder) Then Exit Sub
        pelritoUtils.DeleteFiles(sDeleteFolder, "*.ZIP")
        pelritoUtils.DeleteFiles(sDeleteFolder, "*.BAG")
        pelritoUtils.DeleteFiles(sDeleteFolder, "*.COL")
        pelritoUtils.DeleteFiles(sDeleteFolder, "*.GRP")
        pelritoUtils.DeleteFiles(sDeleteFolder, "*.LAY")
        Try
            System.IO.Directory.Delete(sDeleteFolder)
            System.IO.Directory.Delete(System.IO.Path.GetDirectoryName(sDeleteFolder))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads the tab-separated background matrix: map file, level list, then any number of
    ''' "user=true" columns. For rows naming this user, a level of "DEL" deletes the map, while
    ''' anything else downloads it if needed and moves it to the front of the overlay. Rows with
    ''' fewer than two columns are ignored.
    ''' </summary>
    Private Sub DownloadMapsOfInterest(sMatrixFile As String, sUser As String)
        Dim myMapMatrixReader As New System.IO.StreamReader(sMatrixFile)
        Do
            Dim sLine As String = myMapMatrixReader.ReadLine()
            If sLine Is Nothing Then Exit Do
            Dim sCols() As String = sLine.Split(vbTab)
            If sCols.Count >= 2 Then
                Dim sMapName As String, sLevel As String
                sMapName = System.IO.Path.GetFileNameWithoutExtension(sCols(0))
                sLevel = sCols(1)
                For ix As Integer = 2 To sCols.Count - 1
                    Dim sRequir As String = sCols(ix)
                    If sRequir.ToLower = sUser.ToLower & "=true" Then
                        If sLevel = "DEL" Then
                            DeleteMapFromDevice(sMapName)
                        Else
                            DownloadIfNeeded(sMapName)
                            ApplyLevelsToOverlay(sMapName, sLevel)
                        End If
                    End If
                Next
            End If
        Loop
        myMapMatrixReader.Close()
    End Sub

    ''' <summary>
    ''' Finds a job folder whose name, ignoring any "~suffix", equals the job name
    ''' case-insensitively, and returns the folder name if it contains a same-named job file. For
    ''' example "site" matches folder "Site~0421" when "Site~0421.JFL" exists, returning
    ''' "Site~0421"; no match returns "".
    ''' </summary>
    Private Function FindExistingJob(sJobname As String) As String
        Dim sBaseFolder As String = pelritoUtils.GetMyJobDataFolder()
        Dim sAllJOBFolders() As String = System.IO.Directory.GetDirectories(sBaseFolder)
        Dim iPos As Integer
        For Each sJobFolder As String In sAllJOBFolders
            Dim sBase As String = System.IO.Path.GetFileName(sJobFolder)
            Dim sCompare As String = sBase
            iPos = sBase.IndexOf("~")
            If iPos > 0 Then sCompare = sBase.Substring(0, iPos)
            If sCompare.ToUpper = sJobname.ToUpper Then
                Dim sJobFile As String = sJobFolder & "\" & sBase & ".JFL"
                If System.IO.File.Exists(sJobFile) Then Return System.IO.Path.GetFileNameWithoutExtension(sJobFile)
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Creates a job file that holds only an extended header with the job name, this user and the
    ''' form list, creating the folder first.
    ''' </summary>
    Private Sub CreateJFL(sFullJobName As String, sFormList As String)
        Dim sUsername As String = pelritoUtils.GetConfigSetting("USERNAME")
        Dim sJFLheader As String = pelritoUtils.mkExtendedJobHeader(System.IO.Path.GetFileNameWithoutExtension(sFullJobName), "Console Generated Job", sUsername, sFormList, "")
        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sFullJobName))
        pelritoUtils.WriteCompleteFile(sFullJobName, sJFLheader & System.Environment.NewLine)
    End Sub

    ''' <summary>
    ''' Applies one managed job entry to this device. An active entry ensures the job file exists
    ''' and removes any finished mark; any other value writes the finished mark. A job not found
    ''' locally gets a new folder name with a random tag, for example "Site~0421".
    ''' </summary>
    Private Sub ProcessIndiviualManagedJob(sJobName As String, sFormList As String, sActive As String)
        UpdateStatus("Processing " & sJobName)
        Dim sExistingJob As String = FindExistingJob(sJobName)
        If sExistingJob = "" Then sExistingJob = sJobName & "~" & PartialSuffix()
        Dim sCurrentJobFile As String = pelritoUtils.GetMyJobDataFolder() & "\" & sExistingJob & "\" & sExistingJob & ".JFL"
        Dim sFinished As String = System.IO.Path.ChangeExtension(sCurrentJobFile, ".FIN")
        If sActive.ToUpper = "TRUE" Then
            UpdateStatus("Activating " & System.IO.Path.GetFileName(sCurrentJobFile))
            If Not System.IO.File.Exists(sCurrentJobFile) Then
                CreateJFL(sCurrentJobFile, sFormList)
            End If
            If isJobFinished(sCurrentJobFile) Then
                pelritoUtils.DeleteFile(sFinished)
            End If
        Else
            UpdateStatus("Finishing " & System.IO.Path.GetFileName(sCurrentJobFile))
            If Not isJobFinished(sCurrentJobFile) Then
                pelritoUtils.WriteCompleteFile(sFinished, "Finished at" & pelritoUtils.StandardDate(Date.Now, True))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the form matrix, where each line is "job|forms|user=active|user=active...". Every user
    ''' field that matches USERNAME case-insensitively is applied to that job. For example
    ''' "Site|A,B|ann=True|bob=False" has 3 separators, so fields 2 and 3 are checked. A missing
    ''' matrix returns True.
    ''' </summary>
    Private Function ProcessManagedForms() As Boolean
        Dim sFormMatrixFile As String = pelritoUtils.GetMyDaldarixFolder() & "\inbox\K-FormMatrix.TXT"
        UpdateStatus("Reading form matrix")
        If Not System.IO.File.Exists(sFormMatrixFile) Then Return True

        Dim sLines As List(Of String)
        sLines = pelritoUtils.ReadAllLines(sFormMatrixFile)
        Dim sUsername As String = pelritoUtils.GetConfigSetting("USERNAME")
        Dim sJobName As String
        Dim sFormList As String
        Dim sAUser As String
        Dim sSights As String
        Dim iCharCount As Integer
        Dim iSightField As Integer
        Dim sSnap As String = ""
        For Each sline As String In sLines
            sJobName = pelritoUtils.getCSVField(0, sline, "|")
            sFormList = pelritoUtils.getCSVField(1, sline, "|")
            iCharCount = pelritoUtils.getCharCount(sline, "|")
            For iSightField = 2 To iCharCount

                sSnap = pelritoUtils.getCSVField(iSightField, sline, "|")
                sAUser = pelritoUtils.getCSVField(0, sSnap, "=")
                sSights = pelritoUtils.getCSVField(1, sSnap, "=")
                If sAUser.ToUpper = sUsername.ToUpper Then
                    ProcessIndiviualManagedJob(sJobName, sFormList, sSights)
                End If
            Next

        Next
        Return True
    End Function

    Private Function ProcessManagedMaps() As Boolean
        Dim sMapMatrixFile As String = pelritoUtils.GetMyDaldarixFolder() & "\inbox\K-BackgroundMatrix.txt"
        If Not System.IO.File.Exists(sMapMatrixFile) Then Return True
        UpdateStatus("Managing Maps...")
        Dim sUsername = pelritoUtils.GetConfigSetting("USERNAME")
        DownloadMapsOfInterest(sMapMatrixFile, sUsername)
        Return True
    End Function

    Private Sub eFTPProgrss(s As String)
        UpdateStatus(s)
    End Sub

    Private Sub eFTPError(s As String)
        UpdateStatus(s)
    End Sub

    ''' <summary>
    ''' Creates the FTP helper once from the saved settings and routes its progress and error
    ''' messages through UpdateStatus, so its error text can start the automatic retry.
    ''' </summary>
    Private Sub SetupFTP()
        If Not myFTP Is Nothing Then Exit Sub
        myFTP = New pelritoFTP
        myFTP.ReadConfigFromSettings()
        AddHandler myFTP.eProgressMessage, AddressOf eFTPProgrss
        AddHandler myFTP.eErrorMessage, AddressOf eFTPError
    End Sub

    ''' <summary>
    ''' Treats the USB target as present when its transfer folder exists or can be created.
    ''' </summary>
    Private Function USBpresent(sFolder As String) As Boolean
        Try
            System.IO.Directory.CreateDirectory(sFolder)
            If Not System.IO.Directory.Exists(sFolder) Then Return False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Moves every OutBox file into the K-TransferBox folder on the given drive, so drive "E"
    ''' targets "E:\K-TransferBox". Each source is deleted only after its copy is seen, and the
    ''' first failed copy stops the transfer, leaving the rest queued.
    ''' </summary>
    Private Sub TransferToUSB(sUSBdrive As String)
        Dim sSendFolder As String = pelritoUtils.GetMyDaldarixFolder() & "\OutBox"
        Dim sUSBTransferFolder As String = sUSBdrive & IO.Path.VolumeSeparatorChar & "\K-TransferBox"
        If Not USBpresent(sUSBTransferFolder) Then
            UpdateStatus("USB Transfer Failed")
            Exit Sub
        End If
        UpdateStatus("Transfering to USB")
        Dim sFiles() As String
        Dim sDestFile As String
        sFiles = System.IO.Directory.GetFiles(sSendFolder)
        For Each sSourceFile As String In sFiles
            sDestFile = sUSBTransferFolder & "\" & System.IO.Path.GetFileName(sSourceFile)

            pelritoUtils.CopyFile(sSourceFile, sDestFile)
            If Not System.IO.File.Exists(sDestFile) Then
                UpdateStatus("Copy Fail")
                Exit Sub
            End If

            pelritoUtils.DeleteFile(sSourceFile)
        Next
        UpdateStatus("USB Transfer Complete")
    End Sub

    ''' <summary>
    ''' Unpacks a patch zip beside itself, creating each entry's subfolders before extracting;
    ''' entries that would land outside that folder are skipped.
    ''' </summary>
    Private Sub UnzipPatch(sZIP As String)
        Dim oUnZip As New C1.C1Zip.C1ZipFile(sZIP)
        Dim sDestFolder As String = System.IO.Path.GetDirectoryName(sZIP)

        Dim oEntry As C1.C1Zip.C1ZipEntry

        Dim sLocalFile As String
        For Each oEntry In oUnZip.Entries
            If Not isEntryInsideFolder(oEntry.FileName) Then Continue For
            sLocalFile = sDestFolder & "\" & oEntry.FileName


            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sLocalFile))
            oUnZip.Entries.Extract(oEntry.FileName, sLocalFile)
        Next
        oUnZip.Close()
        oUnZip = Nothing
    End Sub

    ''' <summary>
    ''' Tells the user a reboot is needed and drops a PowerDown marker with "REBOOT" in the temp
    ''' folder; on a device it also starts the splash application.
    ''' </summary>
    Private Sub RebootNOW()
        MessageBox.Show("A Reboot is required", "Patch Update`", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
        pelritoUtils.WriteCompleteFile(pelritoUtils.GetTempFolder() & "\PowerDown.mrk", "REBOOT")
        Dim sRebootApp As String = pelritoUtils.getAppPath() & "\pelritoDeviceSplash.exe"
        If Not pelritoUtils.isPC Then pelritoUtils.StartNewApp(sRebootApp, "", True, False, False)
    End Sub

    ''' <summary>
    ''' Downloads the application patch for the required version over its own FTP connection to the
    ''' update host. Dots are removed from the version, so "2.1.5" becomes "215", and the zip is
    ''' stored in a temp Patches folder for that version. An existing zip skips the whole step, so
    ''' each version is fetched and unpacked only once.
    ''' </summary>
    Private Sub DownloadNewZIP(sVersion As String)
        Dim myFTP As New pelritoFTP
        Dim sZIP As String
        Dim saltFTP As String
        Dim sPocketPC As String = "WM"
        sVersion = sVersion.Replace(".", "")
        saltFTP = "/updates.example/apps/k-mobile" & sVersion & sPocketPC & ".zip"
        sZIP = pelritoUtils.GetTempFolder() & "\Patches\" & sVersion
        System.IO.Directory.CreateDirectory(sZIP)
        sZIP &= "\k-mobile" & sVersion & sPocketPC & ".ZIP"
        If Not System.IO.File.Exists(sZIP) Then
            UpdateStatus("Downloading Patch" & sVersion)
            myFTP.Configure(GetUpdateHost(), "YOUR_FTP_USERNAME", "YOUR_FTP_PASSWORD", 21)
            myFTP.connect(True)
            myFTP.RetrieveFromFTP(saltFTP, sZIP, False)
            myFTP.connect(False)
            If System.IO.File.Exists(sZIP) Then
                UnzipPatch(sZIP)
                RebootNOW()
                _bQuickExit = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies every field of the company config into the local settings, replacing existing values.
    ''' When it names VERSIONREQUIRED, the matching patch is fetched.
    ''' </summary>
    Private Sub ProcessCompanyForcedSettings()
        Dim sCompanyVersion As String = ""
        Dim sCompanyConfig As String = pelritoUtils.GetMyDaldarixFolder() & "\K-CompanyConfig.txt"
        If Not System.IO.File.Exists(sCompanyConfig) Then Exit Sub
        Dim sJSON As String = pelritoUtils.ReadCompleteFile(sCompanyConfig)
        sJSON = sJSON.Replace(System.Environment.NewLine, "")
        Dim sFields As List(Of String) = pelritoUtils.ExtractJSONFieldNames(sJSON)
        Dim sVal As String

        For Each sField As String In sFields
            sVal = pelritoUtils.ExtractJSONfield(sField, sJSON)
            pelritoUtils.SetConfigSetting(sField, sVal)
            If sField.ToUpper = "VERSIONREQUIRED" Then sCompanyVersion = sVal
        Next
        If sCompanyVersion <> "" Then DownloadNewZIP(sCompanyVersion)

    End Sub

    Public Delegate Sub dlgStartLoginProcess()
    ''' <summary>
    ''' Runs on the UI thread when the ping is acknowledged. It only advances to the login stage
    ''' while the ping timeout is still counting, so an acknowledgement arriving after the timeout
    ''' changes nothing in the stage. The reset countdown is restored to 3 and the retry link
    ''' relabelled either way.
    ''' </summary>
    Private Sub StartLoginProcess()
        If TimerTO.Enabled Then
            _iStage = 2
            TimerTO.Enabled = False
            TimerProgress.Enabled = True
        End If
        _iCountDownToPhoneReset = 3
        lnkResetandRetry.Text = "Retry"

    End Sub

    Public Delegate Sub dlgTimerResetToStage1()
    ''' <summary>
    ''' Restarts the state machine at the ping stage, so the queue is not rebuilt.
    ''' </summary>
    Private Sub TimerResetToStage1()
        _iStage = 1
        TimerProgress.Enabled = True
    End Sub

    Public Delegate Sub dlgTimerRebootSeq()
    ''' <summary>
    ''' Starts the phone power-cycle sequence from its first tick.
    ''' </summary>
    Private Sub TimerRebootSeq()
        _iPhoneRebootSeq = 0
        TimerPhoneReboot.Enabled = True
    End Sub

    ''' <summary>
    ''' Tracker queue events can arrive off the UI thread, so the acknowledged ping is handed over
    ''' through Invoke.
    ''' </summary>
    Private Sub TrackerResponce(sender As Object, e As System.EventArgs)
        Try
            Dim args As obraNex.QueueChangedEventArgs = DirectCast(e, obraNex.QueueChangedEventArgs)
            If args.sStatus.StartsWith("ACK:") And args.sStatus.Contains("Ping") Then
                Invoke(New dlgStartLoginProcess(AddressOf StartLoginProcess))
            End If
        Catch ex As Exception
            MessageBox.Show("Responce Err:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The UPDATEHOST setting overrides the default host used for both the ping and the patch
    ''' download.
    ''' </summary>
    Private Function GetUpdateHost() As String
        ' UPDATEHOST in K-Config points the ping and the patch download at another server.
        Dim sHost As String = pelritoUtils.GetConfigSetting("UPDATEHOST")
        If sHost = "" Then sHost = "updates.example"
        Return sHost
    End Function

    ''' <summary>
    ''' Creates the tracker once, pointed at the update host over http, and subscribes to its queue
    ''' changes to catch the ping acknowledgement.
    ''' </summary>
    Private Sub initTracking()
        _myTracker = New obraNex.Tracker
        Dim sServer As String = "http://" & GetUpdateHost()
        _myTracker.SetServer(sServer)
        AddHandler _myTracker.QueueChanged, AddressOf TrackerResponce
    End Sub

    ''' <summary>
    ''' Posts the ping and starts TimerTO; the state machine stays on stage 1 until TrackerResponce
    ''' or the timeout moves it on.
    ''' </summary>
    Private Sub SendPingAndConnect()
        UpdateStatus("Checking internet")
        If _myTracker Is Nothing Then initTracking()
        _myTracker.PostURL("/ping.php?id=1234")
        _iTimeOutCount = 0
        TimerTO.Enabled = True
    End Sub

    ''' <summary>
    ''' Writes a marker file to the temp folder when the sync finishes or is closed.
    ''' </summary>
    Private Sub DropFinishWatchMark()
        pelritoUtils.WriteCompleteFile(pelritoUtils.GetTempFolder() & "\SyncFinished.MRK", "Completed")
    End Sub

    Private Sub ShowMoreLink()
        myLnkMore.SetText("<Delivery Report>")
        myLnkMore.CentreText()
        myLnkMore.Visible = True
    End Sub

    ''' <summary>
    ''' Shows the phone status text next to the progress; signal strength is read but not shown.
    ''' </summary>
    Private Sub UpdateConnectivityStatus()
        Dim sStatus As String = ""
        Dim iSignalStrength As Int32 = 0
        pelritoUtilsMobile.GetPhoneStatus(sStatus, iSignalStrength)
        lblPhoneStatus.Text = "Phone:" & sStatus
        lblPhoneStatus.Visible = True
    End Sub

    ''' <summary>
    ''' One step of the sync per tick. The timer is switched off first so a long step cannot be
    ''' re-entered, and it is switched back on at the end only when the step completed. Early exits
    ''' leave it off: stage 1 waits for the ping, and a failed stage waits for the retry started by
    ''' UpdateStatus or for the user.
    ''' </summary>
    Private Sub TimerProgress_Tick(sender As System.Object, e As System.EventArgs) Handles TimerProgress.Tick
        TimerProgress.Enabled = False
        If _bManagedGPRS Then UpdateConnectivityStatus()
        '0 = Initialising stage
        '1  = Pinging Wakeup
        '2  = Login to Server
        '3  = Getting Files
        '4  = Getting forms updated
        '5  = Sending changes
        '6  = Getting maps updated
        '1000 = colapse down
        If _iStage = 0 Then 'Initialising stage
            UpdateStatus("Compiling Queue")
            ' Outbox subfolders and photos are zipped before the jobs are queued, so the later
            ' file count includes the zips.
            If _bLanviVan Then ZipOutboxFolders()
            If pelritoUtils.GetConfigSetting("ZIPPHOTOS") = "True" Then ZipOutboxPhotos()
            ExtractChangesFromCurrentJob()
            ExtractChangesFromFinishedJobs()
            ' The .PPJFL duplicates are made after all jobs are queued so every queued job gets
            ' one.
            If _bSendPPToAutomatedServer Then DuplicateJFLSs()
            _iStage = 1
        Else
            If _iStage = 1 Then 'Pinging Wakeup
                If _bViaFTP Then
                    SendPingAndConnect()
                    Exit Sub
                Else
                    ' Without FTP there is nothing to ping or log into, so the flow goes straight
                    ' to the local unpack steps in stage 3.
                    _iStage = 3
                End If
            Else
                If _iStage = 2 Then 'Login to Server
                    SetupFTP()
                    If Not myFTP.connect(True) Then
                        lblSummary.Text = "Failed to Connect" & System.Environment.NewLine & pelritoUtils.GetConfigSetting("COMPANY")
                        lblSummary.Visible = True
                        ' A failed login leaves the timer off and shows the message; only the
                        ' retry link or an abort moves on from here.
                        Exit Sub
                    End If
                    _iStage = 3
                Else
                    If _iStage = 3 Then 'Getting Files
                        If _bViaFTP Then
                            UpdateStatus("Downloading jobs...")
                            ' Each failed download step exits without advancing, so a retry
                            ' repeats this stage from its start.
                            If Not RetreiveMyInboxFromFTP() Then Exit Sub
                            If Not RetreiveGlobalSyncFromFTP() Then Exit Sub
                            If Not ProcessManagedMaps() Then Exit Sub
                            If Not ProcessManagedForms() Then Exit Sub
                            lblSummary.Text = ""
                        End If
                        ' Unpacking runs in every mode so packages copied into the inbox by other
                        ' means are installed too.
                        UnzipAnyAssignment()
                        UnzipMapsSent()
                        _iStage = 4
                    Else
                        If _iStage = 4 Then 'Getting forms updated
                            If _bViaFTP Then
                                UpdateStatus("Checking Forms...")
                                If Not RetreiveFormsFromFTP() Then Exit Sub
                                lblSummary.Text = ""
                            End If
                            _iStage = 5
                        Else
                            If _iStage = 5 Then 'Sending changes
                                If _bViaFTP Then
                                    UpdateStatus("Sending updates...")
                                    If Not SendOutboxToFTP() Then
                                        ' The delivery log gets a line for both outcomes; after a
                                        ' failure the stage stays at 5 so the retry resends what
                                        ' is left in the OutBox.
                                        SaveSendReport(False)
                                        Exit Sub
                                    Else
                                        SaveSendReport(True)
                                    End If
                                    lblSummary.Text = ""
                                End If
                                _iStage = 6
                            Else
                                If _iStage = 6 Then 'Maps
                                    ' Maps are only fetched over FTP and when map sync is switched
                                    ' on.
                                    If _bViaFTP And _bGetMaps Then
                                        _iStage = 7
                                    Else
                                        _iStage = 999
                                    End If
                                Else
                                    If _iStage = 7 Then 'Getting maps updated
                                        UpdateStatus("Checking Maps...")
                                        ' The map result is not checked; the sync finishes even
                                        ' when a map download failed.
                                        RetreiveMapsFromFTP()
                                        _iStage = 999
                                    Else
                                        If _iStage = 999 Then 'for lanvivan, make extra pass when all is ready
                                            If Not myFTP Is Nothing Then myFTP.connect(False)
                                            ' Company settings are applied after the connection is
                                            ' closed because a required version opens its own
                                            ' connection to the update host.
                                            ProcessCompanyForcedSettings()
                                            If _bViaFTP Then
                                                lblSummary.Text = _iUploadCount & " File(s) sent" & System.Environment.NewLine & _iDownloadCount & " Job(s) retrieved"
                                                UpdateStatus("Sync Complete")
                                            Else
                                                UpdateStatus("Copied to Outbox")
                                                If _sViaUSB <> "" Then TransferToUSB(_sViaUSB)

                                            End If

                                            DropFinishWatchMark()
                                            pelritoUtils.PlaySoundFile("OK.WAV")
                                            mylnkAbort.SetText("OK")
                                            ' The finished form stays open with the timer off; the
                                            ' OK link then shows the delivery summary or closes
                                            ' the form.
                                            TimerProgress.Enabled = False
                                            If _bQuickExit Then
                                                Me.Close()
                                                Return
                                            End If
                                            Exit Sub
                                        Else
                                            ' Stage values above 999 come from AbortNow and close
                                            ' the form after releasing the instance marker.
                                            If _iStage > 999 Then 'colapse down
                                                DropFinishWatchMark()
                                                CheckForExistingInstance("CLOSE")
                                                Me.Close()
                                                Exit Sub
                                            End If
                                        End If

                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        TimerProgress.Enabled = True
    End Sub

    ''' <summary>
    ''' Disconnects if connected and jumps past the finishing pass, so the next tick closes the
    ''' form.
    ''' </summary>
    Private Sub AbortNow()
        If (_bViaFTP And Not myFTP Is Nothing) AndAlso myFTP.isConnected Then myFTP.connect(False)
        _iStage = 9999
        TimerProgress.Enabled = True

    End Sub

    Private Sub pelritoProgressBar_Click(sender As System.Object, e As System.EventArgs)


    End Sub

    ''' <summary>
    ''' Toggles map sync for this run and stores the choice so the next sync starts with it.
    ''' </summary>
    Private Sub lnkMapSync_Click(sender As System.Object, e As System.EventArgs) Handles lnkMapSync.Click
        _bGetMaps = Not _bGetMaps
        If Not _bGetMaps Then
            lnkMapSync.Text = "MapSync: Off"
            pelritoUtils.SetConfigSetting("MapSync", "Off")
        Else
            pelritoUtils.SetConfigSetting("MapSync", "On")
            lnkMapSync.Text = "MapSync: On"
        End If
    End Sub

    ''' <summary>
    ''' Shows the map-sync link for the LANVIVAN company or when a map sync folder is configured,
    ''' and turns map sync on if it was left on last time.
    ''' </summary>
    Private Sub ResetLastMapSyncEnabled()
        If pelritoUtils.GetConfigSetting("COMPANY").ToUpper = "LANVIVAN" Then
            lnkMapSync.Visible = True
        End If
        If pelritoUtils.GetConfigSetting("MAPSYNCFOLDER") <> "" Then
            lnkMapSync.Visible = True
        End If
        If pelritoUtils.GetConfigSetting("MapSync") = "On" Then
            _bGetMaps = True
            lnkMapSync.Text = "MapSync: On"
        End If


    End Sub

    Private Sub pelritoProgressBar_Click_1(sender As System.Object, e As System.EventArgs) Handles pelritoProgressBar.Click

    End Sub

    Private Sub lblSummary_ParentChanged(sender As Object, e As System.EventArgs) Handles lblSummary.ParentChanged

    End Sub

    ''' <summary>
    ''' Starts a retry. Once the countdown has reached zero the phone is power-cycled first;
    ''' otherwise the countdown drops by one when GPRS is managed and the flow returns to the ping
    ''' stage. The link text warns when the next retry will reset the phone.
    ''' </summary>
    Private Sub StartRetryProcess()
        lblStatus.Text = ""
        TimerAutoRetry.Enabled = False

        If _iCountDownToPhoneReset <= 0 Then
            UpdateStatus("Resetting")
            Invoke(New dlgTimerRebootSeq(AddressOf TimerRebootSeq))
        Else 'no connection so go to 1
            If _bManagedGPRS Then _iCountDownToPhoneReset = _iCountDownToPhoneReset - 1
            If _iCountDownToPhoneReset <= 0 Then lnkResetandRetry.Text = "Reset Phone && Retry"
            lnkResetandRetry.Visible = False
            Invoke(New dlgTimerResetToStage1(AddressOf TimerResetToStage1))
        End If
    End Sub

    Private Sub lnkResetandRetry_Click(sender As System.Object, e As System.EventArgs) Handles lnkResetandRetry.Click
        StartRetryProcess()
    End Sub


    ''' <summary>
    ''' Counts ping timeout ticks and shows a growing row of dots; after the seventh tick with no
    ''' acknowledgement it gives up and starts the retry timer.
    ''' </summary>
    Private Sub TimerTO_Tick(sender As System.Object, e As System.EventArgs) Handles TimerTO.Tick
        _iTimeOutCount = _iTimeOutCount + 1
        UpdateStatus("Checking internet" & New String("."c, _iTimeOutCount))
        If _iTimeOutCount > 6 Then
            UpdateStatus("No internet connection")
            TimerTO.Enabled = False
            _iTimeToRetry = 0
            TimerAutoRetry.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Waits through retry ticks, sounding a warning on the first, and starts the retry on the
    ''' sixth.
    ''' </summary>
    Private Sub TimerAutoRetry_Tick(sender As System.Object, e As System.EventArgs) Handles TimerAutoRetry.Tick
        _iTimeToRetry = _iTimeToRetry + 1
        UpdateStatus("Waiting to retry" & New String("."c, _iTimeToRetry))
        If _iTimeToRetry = 1 Then pelritoUtils.PlaySoundFile("Problem.WAV")
        If _iTimeToRetry > 5 Then
            StartRetryProcess()
        End If
    End Sub

    ''' <summary>
    ''' Power-cycles GPRS over 15 ticks: power off on tick 1, progress dots on ticks 2 to 9, power
    ''' on at tick 10 and more dots on ticks 11 to 14. Tick 15 stops the timer, restores the
    ''' countdown to 5 and returns to the ping stage.
    ''' </summary>
    Private Sub TimerPhoneReboot_Tick(sender As System.Object, e As System.EventArgs) Handles TimerPhoneReboot.Tick
        _iPhoneRebootSeq = _iPhoneRebootSeq + 1
        If _iPhoneRebootSeq = 1 Then
            pelritoUtils.PowerGPRS(0)
        Else
            If _iPhoneRebootSeq < 10 Then
                UpdateStatus("Resetting" & New String("."c, _iPhoneRebootSeq - 1))
            Else
                If _iPhoneRebootSeq = 10 Then
                    UpdateStatus("Warming up")
                    pelritoUtils.PowerGPRS(1)
                Else
                    If _iPhoneRebootSeq < 15 Then
                        UpdateStatus("Warming up" & New String("."c, _iPhoneRebootSeq - 9))
                    Else
                        If _iPhoneRebootSeq = 15 Then
                            TimerPhoneReboot.Enabled = False
                            lnkResetandRetry.Text = "Retry"
                            _iCountDownToPhoneReset = 5
                            lnkResetandRetry.Visible = False
                            Invoke(New dlgTimerResetToStage1(AddressOf TimerResetToStage1))
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub lblAbort_ParentChanged(sender As Object, e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' When the sync has finished, the first click on OK shows the delivery summary; any later
    ''' click, or a click during the sync, aborts and closes.
    ''' </summary>
    Private Sub MyClickableLabel1_eMyClick1() Handles mylnkAbort.eMyClick
        If mylnkAbort.GetText = "OK" And Not lblSendSummary.Visible And Not lblSendSummary.Text.StartsWith("<") Then
            DisplaySummary()
            Exit Sub
        End If
        AbortNow()
    End Sub

    Private Sub myLnkMore_Click(sender As Object, e As System.EventArgs) Handles myLnkMore.Click


    End Sub

    ''' <summary>
    ''' Shows the delivery summary.
    ''' </summary>
    Private Sub myLnkMore_eMyClick() Handles myLnkMore.eMyClick
        DisplaySummary()
        Exit Sub
    End Sub

    Private Sub mylnkAbort_Click(sender As Object, e As System.EventArgs) Handles mylnkAbort.Click

    End Sub


    ''' <summary>
    ''' Feature tally for one class in the delivery summary; a new tally starts at 1 because it is
    ''' only created when the first feature of that class is counted.
    ''' </summary>
    Private Class classSummary
        Public sClass As String
        Public iCount As Integer

        Public Sub New(sNewClass As String)
            sClass = sNewClass
            iCount = 1
        End Sub
    End Class
End Class
