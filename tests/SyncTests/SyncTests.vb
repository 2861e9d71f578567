' 003 K-Sync: the other ways a sync runs, and the rules its stages rest on.
Imports System.IO.Compression

Public Class SyncTests
    Implements IClassFixture(Of SyncServers)
    Private ReadOnly _servers As SyncServers

    Public Sub New(servers As SyncServers)
        ' One SyncServers instance is shared by every test in this class.
        _servers = servers
    End Sub

    Private Shared Function Outbox(ParamArray parts() As String) As String
        Return Path.Combine({Daldarix, "OutBox"}.Concat(parts).ToArray())
    End Function

    Private Shared Function CallPrivate(target As Object, name As String, ParamArray args() As Object) As Object
        ' GetMethod returns Nothing for a missing name, so a wrong name fails with a
        ' NullReferenceException rather than an assertion.
        Return target.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, args)
    End Function

    <Fact>
    Public Sub ASecondInstanceIsRefused()
        FreshConfig()
        ' A lock file holding a live process id (this one's) makes the new form refuse to run and
        ' dispose itself during Show.
        File.WriteAllText(Path.Combine(Temp, "SyncProcess.txt"), Process.GetCurrentProcess().Id.ToString())
        Dim f As New velsaRia.frmSync
        f.Show()
        Assert.True(f.IsDisposed)
        ' The refusing form leaves the other instance's lock file in place.
        Assert.True(File.Exists(Path.Combine(Temp, "SyncProcess.txt")))
    End Sub

    <Fact>
    Public Sub ExportsTheJobAsCsvWithLatitudeAndLongitude()
        Dim current = Path.Combine(Daldarix, "MobileData", "Job1", "Job1.JFL")
        ' EXPORTFORMAT CSV together with EXPORTLATLNG switches the exported columns from grid
        ' coordinates to Lat, Lng and Alt.
        FreshConfig("CURRENTJOB:""" & current & """,", "EXPORTFORMAT:""CSV"",", "EXPORTLATLNG:""True"",")
        File.WriteAllText(Path.Combine(Daldarix, "K-GPScoordsys.dat"), "2" & vbLf)
        Job("Job1", "{_CLASS:""TREE"",_FOID:""1"",_GEOM:""POINT(315904 234671 12)"",_STYLE:""Green"",Height:""5""},")
        Dim f = RunSync()
        Assert.Equal("Copied to Outbox", f.lblStatus.Text)
        Dim csv = File.ReadAllLines(Outbox("Job1.CSV"))
        Assert.Equal("_CLASS,_FOID,Lat,Lng,Alt,Height", csv(0))
        Dim cells = csv(1).Split(","c)
        Assert.Equal({"TREE", "1"}, cells.Take(2).ToArray())
        ' Compared to two decimal places, so small rounding in the conversion still passes.
        Assert.Equal(53.3498, Double.Parse(cells(2)), 2)
        Assert.Equal(-6.2603, Double.Parse(cells(3)), 2)
        ' The altitude is written with three decimals, e.g. 12 becomes "12.000"; Height keeps its
        ' raw text.
        Assert.Equal({"12.000", "5"}, cells.Skip(4).ToArray())
        f.Close()
    End Sub

    <Fact>
    Public Sub ZipsTheOutboxFoldersAndPhotos()
        ' ZIPPHOTOS makes the sync zip the loose photos; the DEVICE value D1 appears in the photo
        ' archive's name.
        FreshConfig("ZIPPHOTOS:""True"",", "WORKFLOW:""LANVIVAN"",", "DEVICE:""D1"",")
        Directory.CreateDirectory(Outbox("Survey"))
        File.WriteAllText(Outbox("Survey", "notes.txt"), "notes")
        File.WriteAllText(Outbox("a.JPG"), "photo")
        Dim f = RunSync()
        Dim photos = Directory.GetFiles(Outbox(), "PhotoGroup-D1-*.zip").Single()
        Using z = ZipFile.OpenRead(photos)
            Assert.Equal("a.JPG", z.Entries.Single().FullName)
        End Using
        ' Each OutBox folder is zipped under its name plus "~" and a suffix; the folder and the
        ' zipped photo are then removed.
        Dim folder = Directory.GetFiles(Outbox(), "Survey~*.zip").Single()
        Using z = ZipFile.OpenRead(folder)
            Assert.Equal("notes.txt", z.Entries.Single().FullName)
        End Using
        Assert.False(Directory.Exists(Outbox("Survey")))
        Assert.False(File.Exists(Outbox("a.JPG")))
        f.Close()
    End Sub

    <Fact>
    Public Sub CopiesTheOutboxToTheUsbTransferFolder()
        Dim usb = Path.Combine(Daldarix, "usb")   ' the drive's mount folder
        ' The SYNC value names USB mode with the drive's mount folder in single quotes; files are
        ' copied into K-TransferBox under that folder.
        FreshConfig("SYNC:""USB '" & usb & "'"",")
        Directory.CreateDirectory(Outbox())
        File.WriteAllText(Outbox("Job9.JFL"), "job")
        Dim transfer = Path.Combine(usb, "K-TransferBox")
        Dim f = RunSync()
        Assert.Equal("USB Transfer Complete", f.lblStatus.Text)
        Assert.Equal("job", File.ReadAllText(Path.Combine(transfer, "Job9.JFL")))
        ' After the copy, the OutBox is emptied.
        Assert.Empty(Directory.GetFiles(Outbox()))
        f.Close()

    End Sub

    <Fact>
    Public Sub AFailedConnectionRetriesFromThePing()
        ' Keeps every cloud setting but points FTPPORT at port 1, where nothing listens, so the
        ' connection fails.
        FreshConfig(_servers.Config().Select(Function(s) s.Replace("FTPPORT:""21""", "FTPPORT:""1""")).ToArray())
        Dim f = RunSync(60)
        Assert.True(f.TimerAutoRetry.Enabled)

        ' The failed connection leaves the form at stage 2 with the retry timer running.
        Assert.Equal(2, Stage(f))
        ' Six retry ticks take it back to stage 1: the retry timer stops and the progress timer
        ' restarts.
        For i = 1 To 6
            Raise(f, "TimerAutoRetry_Tick")
        Next
        Assert.Equal(1, Stage(f))
        Assert.False(f.TimerAutoRetry.Enabled)
        Assert.True(f.TimerProgress.Enabled)
        Raise(f.mylnkAbort, "myClickableLabel_Click")   ' Abort
        Assert.True(WaitFor(Function() f.IsDisposed))
        ' Even an aborted sync writes the finish marker.
        Assert.True(File.Exists(Path.Combine(Temp, "SyncFinished.MRK")))
    End Sub

    <Fact>
    Public Sub AnAssignmentThatFailsToConvertRetries()
        FreshConfig(_servers.Config())
        ' The second row has only 6 of the header's 12 columns, so converting this assignment
        ' fails.
        _servers.Put("Bob/Bad_burialrecords.CSV", "PlotID,Section,Row,Number,Surname,Forename,Age,Year,Notes,Type,Ref,Plot" & vbCrLf &
                     "P1,A,1,2,Smith,John,80,2001,none,grave,R1,Plot1" & vbCrLf & "P1,A,1,2,Smithson,Janet" & vbCrLf)
        Dim f = RunSync(60)
        Assert.True(f.TimerAutoRetry.Enabled)
        ' A failed conversion waits for a retry at stage 3. The timer is switched off before Close
        ' so it cannot fire on the closing form.
        Assert.Equal(3, Stage(f))
        f.TimerAutoRetry.Enabled = False
        f.Close()
    End Sub

    <Fact>
    Public Sub DownloadsAndUnpacksThePatchTheCompanyRequires()
        ' Pointing UPDATEHOST at the local FTP server sends the patch download through the updates
        ' login.
        FreshConfig("UPDATEHOST:""127.0.0.1"",")
        File.WriteAllText(Path.Combine(Daldarix, "K-CompanyConfig.txt"), "VERSIONREQUIRED:""2.1.0"",")
        ' VERSIONREQUIRED "2.1.0" loses its dots to give "210", which names both the archive here
        ' and the Patches/210 folder checked below.
        SyncServers.Zip(Path.Combine(_servers.Updates, "updates.example", "apps", "k-mobile210WM.zip"), "k-mobile.exe", "Resources/new.png")
        Dim f As velsaRia.frmSync = Nothing
        ' AnswerDialogs clicks OK on the modal reboot dialog the run opens.
        AnswerDialogs(Sub() f = RunSync(), "OK")   ' "A Reboot is required"

        Dim patch = Path.Combine(Temp, "Patches", "210")
        Assert.Equal("Resources/new.png", File.ReadAllText(Path.Combine(patch, "Resources", "new.png")))
        Assert.Equal("2.1.0", pelritoUtils.GetConfigSetting("VERSIONREQUIRED"))
        ' Accepting the reboot writes REBOOT into PowerDown.mrk.
        Assert.Equal("REBOOT", File.ReadAllText(Path.Combine(Temp, "PowerDown.mrk")))
    End Sub

    <Fact>
    Public Sub OnlyEditedFinishedOrDeletedLinesAreWorthSending()
        Dim f As New velsaRia.frmSync
        Assert.True(CallPrivate(f, "isLineWorthSending", "{_CLASS:""TREE"",_EDITTED:""1""},"))
        Assert.True(CallPrivate(f, "isLineWorthSending", "{FinishedTime:""x""},"))
        Assert.True(CallPrivate(f, "isLineWorthSending", "{FEATUREDELETE:""3""},"))
        ' A plain, unedited feature line is not sent.
        Assert.False(CallPrivate(f, "isLineWorthSending", "{_CLASS:""TREE"",Height:""5""},"))
    End Sub

    <Fact>
    Public Sub APartialSendTakesTheChangesSinceTheLastSend()
        FreshConfig()
        ' Lines: a header, an edited TREE before the "Job Sent" comment, then an unedited TREE 2
        ' and an edited TREE 3 after it.
        Dim sJob = Job("Job1", "{_CLASS:""JOBHEADER""},", "{_CLASS:""TREE"",_FOID:""1"",_EDITTED:""1""},", "{Comment:""Job Sent @ x"",}", "{_CLASS:""TREE"",_FOID:""2""},", "{_CLASS:""TREE"",_FOID:""3"",_EDITTED:""1""},")
        Dim part = Path.Combine(Temp, "part.JFL")
        Dim f As New velsaRia.frmSync
        Assert.True(CallPrivate(f, "BuildChangesFile", sJob, part))
        ' Only the header and the edited lines after the last "Job Sent" comment are kept: TREE 1
        ' comes before the comment and TREE 2 is unedited.
        Assert.Equal({"{_CLASS:""JOBHEADER""},", "{_CLASS:""TREE"",_FOID:""3"",_EDITTED:""1""},"}, File.ReadAllLines(part))
        ' Building the changes file also appends a fresh "Job Sent" comment to the job itself.
        Assert.StartsWith("{Comment:""Job Sent @ ", File.ReadAllLines(sJob).Last())
        File.WriteAllText(sJob, "{_CLASS:""JOBHEADER""}," & vbCrLf & "{_CLASS:""TREE""}," & vbCrLf)
        ' With nothing edited since the last send, the call returns False.
        Assert.False(CallPrivate(f, "BuildChangesFile", sJob, part))
    End Sub

    <Fact>
    Public Sub OutboxNamesCarryTheDeviceAsAskedAndThePartialSuffix()
        FreshConfig("DEVICE:""D1"",")
        Dim f As New velsaRia.frmSync
        ' With no OUTBOXFORMAT, only the job's file name is kept and placed under the given
        ' folder.
        Assert.Equal("out\Job1.JFL", CallPrivate(f, "mkOutboxFileName", "out", "x\Job1.JFL", ""))
        pelritoUtils.SetConfigSetting("OUTBOXFORMAT", "Device")
        ' "Device" puts the DEVICE value before the name and the suffix in parentheses after it,
        ' e.g. D1 + Job1 + (0042).
        Assert.Equal("out\D1Job1(0042).JFL", CallPrivate(f, "mkOutboxFileName", "out", "x\Job1.JFL", "0042"))
        pelritoUtils.SetConfigSetting("OUTBOXFORMAT", "Suffix Device")
        ' "Suffix Device" puts the DEVICE value after the name.
        Assert.Equal("out\Job1D1.JFL", CallPrivate(f, "mkOutboxFileName", "out", "x\Job1.JFL", ""))
    End Sub

    <Fact>
    Public Sub CsvLinesFollowTheHeaderWithGridCoordinatesAndQuotedValues()
        FreshConfig()
        Dim f As New velsaRia.frmSync
        Dim csv = Path.Combine(Temp, "line.csv")
        Using w As New StreamWriter(csv)
            ' The class is upper-cased, each coordinate gets three decimals, the geometry type is
            ' written as Point, a value containing a comma is quoted, and the 01/01/0001 date
            ' gives no cell at all.
            CallPrivate(f, "OutputCSVline", w, "{_CLASS:""tree"",_GEOM:""POINT(1.5 2 3)"",Notes:""a,b"",When:""01/01/0001""},", "_CLASS,E,N,Z,Geometry,Notes,When")
        End Using
        Assert.Equal("TREE,1.500,2.000,3.000,Point,""a,b""", File.ReadAllText(csv).Trim())
        Dim sJob = Job("Job1", "{_CLASS:""TREE"",_FOID:""1"",_GEOM:""POINT(1 2 3)"",_STYLE:""Green"",Height:""5""},")
        ' The header takes the job's field names with _GEOM replaced by E,N,Z and _STYLE left out.
        Assert.Equal("_CLASS,_FOID,E,N,Z,Height", CallPrivate(f, "GenerateHeader", "TREE", sJob))
    End Sub
End Class
