' 003 K-Sync: one full cloud sync against the local FTP server and tracker stand-in; each test
' checks one of its jobs.
Public Class CloudSync
    Implements IDisposable
    ''' <summary>
    ''' Created by its field initializer before the constructor body runs, so the FTP server and
    ''' tracker are already listening when the constructor puts the server files below.
    ''' </summary>
    Public ReadOnly Servers As New SyncServers
    ''' <summary>
    ''' Left open after the run so the last test can click through the finished form; Dispose
    ''' releases it.
    ''' </summary>
    Public ReadOnly Form As velsaRia.frmSync
    ''' <summary>
    ''' Read straight after the run, because FinishesWithTheMarkerAndClosesOnOK later clicks the
    ''' form and changes what it shows.
    ''' </summary>
    Public ReadOnly StatusAtEnd As String

    ''' <summary>
    ''' As an xUnit class fixture this runs one full sync for the whole test class, and each test
    ''' only inspects what that single run left behind.
    ''' </summary>
    Public Sub New()
        Dim s = Servers
        ' Assignments sit in the server folder named by USERNAME in Config; after the run the
        ' tests expect them downloaded and that folder empty on the server.
        s.Put("Bob/A1.JFL", "{_CLASS:""JOBHEADER"",NAME:""A1""}," & vbCrLf)
        ' A plain CSV assignment; the ID column must come out as _FOID and the other columns as
        ' fields, in order.
        s.Put("Bob/Plots.CSV", "ID,Name,Depth" & vbCrLf & "P1,Pump,3" & vbCrLf)
        ' The burial and deed CSVs share the prefix before the underscore and become one job,
        ' matched on PlotID, with the deed's Owner added as D_Owner.
        s.Put("Bob/Cem_burialrecords.CSV", "PlotID,Section,Row,Number,Surname,Forename,Age,Year,Notes,Type,Ref,Plot" & vbCrLf & "P1,A,1,2,Smith,John,80,2001,none,grave,R1,Plot1" & vbCrLf)
        s.Put("Bob/Cem_deeds.CSV", "PlotID,Section,Row,Number,Owner" & vbCrLf & "P1,A,1,2,Jones" & vbCrLf)
        ' Zip writes each entry's own name as its content, so UnpacksAssignmentZips can expect
        ' Site.JFL to contain the text "Site.JFL".
        SyncServers.Zip(Path.Combine(s.Company, "Bob", "Site.ZFL"), "Site.JFL")
        s.Put("GlobalSync/K-CompanyConfig.txt", "COMPANYSETTING:""yes"",")
        ' One form-matrix line for this user; after the sync the tests expect exactly one
        ' MobileData folder named Survey~ followed by a suffix.
        s.Put("GlobalSync/K-FormMatrix.TXT", "Survey|TREE|Bob=True" & vbCrLf)
        ' A tab-separated background-matrix line; after the sync the tests expect Town.ZIP
        ' unpacked under OS DATA and Town named in K-Overlay as both MASTERORDER and LEVEL1.
        s.Put("GlobalSync/K-BackgroundMatrix.txt", "Town.ZIP" & vbTab & "1" & vbTab & "Bob=true" & vbCrLf)
        SyncServers.Zip(Path.Combine(s.Company, "ManagedMaps", "Town.ZIP"), "Town.GRP")
        ' The server's audit text "v2" differs from the local "v1" written below, so the forms are
        ' refreshed and the local OLD.JSN is moved under Forms/Legacy.
        s.Put("Forms/Audit.txt", "v2")
        s.Put("Forms/TREE.JSN", "{_CLASS:""TREE"",Height:""""}")
        ' Only fetched because MapSync is On in the config below.
        s.Put("OS DATA/Region/Region.GRP", "region")
        ' The upload target has to exist on the server, since
        ' QueuesTheCurrentAndFinishedJobsAndUploadsTheOutbox lists its files.
        Directory.CreateDirectory(Path.Combine(s.Company, "MobileSends"))

        ' The current job's path goes into CURRENTJOB, so Job1 is queued even though nothing links
        ' to it from the OutBox.
        Dim current = Path.Combine(Daldarix, "MobileData", "Job1", "Job1.JFL")
        FreshConfig(s.Config("CURRENTJOB:""" & current & """,", "MapSync:""On"","))
        Job("Job1", "{_CLASS:""JOBHEADER"",NAME:""Job1""},", "{_CLASS:""TREE"",_FOID:""1"",_GEOM:""POINT(100 200 3)"",_EDITTED:""1"",Height:""5""},")
        ' Job returns the path of the job file, and that path becomes the content of Job2.lnk,
        ' which marks Job2 as a finished job to send.
        Dim finished = Job("Job2", "{_CLASS:""JOBHEADER"",NAME:""Job2""},", "{_CLASS:""TREE"",_FOID:""2"",_EDITTED:""1""},")
        Directory.CreateDirectory(Path.Combine(Daldarix, "OutBox"))
        File.WriteAllText(Path.Combine(Daldarix, "OutBox", "Job2.lnk"), finished)
        File.WriteAllText(Path.Combine(Daldarix, "OutBox", "a.JPG"), "photo")
        Directory.CreateDirectory(Path.Combine(Daldarix, "Forms"))
        File.WriteAllText(Path.Combine(Daldarix, "Forms", "Audit.txt"), "v1")
        File.WriteAllText(Path.Combine(Daldarix, "Forms", "OLD.JSN"), "{}")
        ' The maps folder under Personal, which the tests read Town and Region from.
        Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "OS DATA"))
        ' Blocks for up to 120 seconds while the form's own timers run every stage.
        Form = RunSync()
        StatusAtEnd = Form.lblStatus.Text
    End Sub

    ''' <summary>
    ''' The form is disposed before the servers are stopped.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Dispose()
        Servers.Dispose()
    End Sub
End Class

Public Class CloudSyncTests
    Implements IClassFixture(Of CloudSync)
    Private ReadOnly _sync As CloudSync

    Public Sub New(sync As CloudSync)
        _sync = sync
    End Sub

    ''' <summary>
    ''' Joins the given parts under the Daldarix folder, e.g. Local("OutBox") gives Daldarix/OutBox.
    ''' </summary>
    Private Function Local(ParamArray parts() As String) As String
        Return Path.Combine({Daldarix}.Concat(parts).ToArray())
    End Function

    <Fact>
    Public Sub QueuesTheCurrentAndFinishedJobsAndUploadsTheOutbox()
        Dim sends = Path.Combine(_sync.Servers.Company, "MobileSends")
        ' Ordinal order puts upper case first: "J" (74) sorts before "a" (97), so the expected
        ' order is Job1.JFL, Job2.JFL, a.JPG.
        Assert.Equal({"Job1.JFL", "Job2.JFL", "a.JPG"}, Directory.GetFiles(sends).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(n) n, StringComparer.Ordinal).ToArray())
        ' The uploaded current job still carries its edited line in full.
        Assert.Contains("_EDITTED:""1"",Height:""5""", File.ReadAllText(Path.Combine(sends, "Job1.JFL")))
        Assert.Empty(Directory.GetFiles(Local("OutBox")))
        ' A .syncd file beside the current job records that it was sent.
        Assert.True(File.Exists(Local("MobileData", "Job1", "Job1.syncd")))
        ' The counts cover both jobs: one JOBHEADER and one TREE each. The parentheses are escaped
        ' because Assert.Matches reads the text as a regular expression.
        Assert.Matches("COMPLETED Delivery Notification:" & vbTab & "2 JOBHEADER\(s\)" & vbTab & "2 TREE\(s\)", File.ReadAllText(Local("K-Delivery.TXT")))
    End Sub

    <Fact>
    Public Sub PingsLogsInAndDownloadsMyAssignmentsDeletingThemRemotely()
        Assert.Contains("/ping.php?id=1234", _sync.Servers.Tracker.Log)
        Assert.Equal("{_CLASS:""JOBHEADER"",NAME:""A1""}," & vbCrLf, File.ReadAllText(Local("MobileData", "A1", "A1.JFL")))
        ' After downloading, the sync deletes the assignments from the user's folder on the
        ' server.
        Assert.Empty(Directory.GetFiles(Path.Combine(_sync.Servers.Company, "Bob")))
    End Sub

    <Fact>
    Public Sub ConvertsACsvAssignmentToAJob()
        ' The ID column becomes _FOID and the other columns follow in order; with no coordinates
        ' in the CSV the geometry is POINT(0 0).
        Assert.Equal("{_CLASS:""PLOT"",_FOID:""P1"",_GEOM:""POINT(0 0)"",_STYLE:""Green,112"",Name:""Pump"",Depth:""3""},",
                     File.ReadAllText(Local("MobileData", "Plots", "Plots.JFL")).Trim())
    End Sub

    <Fact>
    Public Sub ConvertsBurialAndDeedRecordsToAJob()
        ' Every burial column after PlotID is kept in order, and the matching deed row adds only
        ' its Owner, prefixed D_.
        Assert.Equal("{_CLASS:""PLOT"",_FOID:""P1"",_GEOM:""POINT(0 0)"",_STYLE:""Yellow,1"",Section:""A"",Row:""1"",Number:""2"",Surname:""Smith"",Forename:""John"",Age:""80"",Year:""2001"",Notes:""none"",Type:""grave"",Ref:""R1"",Plot:""Plot1"",D_Owner:""Jones""},",
                     File.ReadAllText(Local("MobileData", "Cem", "Cem.JFL")).Trim())
    End Sub

    <Fact>
    Public Sub UnpacksAssignmentZips()

        Assert.Equal("Site.JFL", File.ReadAllText(Local("MobileData", "Site", "Site.JFL")))
        ' Once unpacked, no .ZFL archive is left in the inbox.
        Assert.Empty(Directory.GetFiles(Local("inbox"), "*.ZFL"))
    End Sub

    <Fact>
    Public Sub DownloadsGlobalFilesAndAppliesTheCompanySettings()
        Assert.True(File.Exists(Local("K-CompanyConfig.txt")))
        Assert.Equal("yes", pelritoUtils.GetConfigSetting("COMPANYSETTING"))
    End Sub

    <Fact>
    Public Sub ManagesJobsAndMapsFromTheMatrices()
        ' Single fails unless the matrix created exactly one Survey~ folder; its job file is named
        ' after the folder.
        Dim survey = Directory.GetDirectories(Local("MobileData"), "Survey~*").Single()
        Assert.Contains("Survey", File.ReadAllText(Path.Combine(survey, Path.GetFileName(survey) & ".JFL")))
        Dim maps = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "OS DATA")
        ' The zip is unpacked into a folder named after it, inside a folder of the same name,
        ' giving Town/Town/Town.GRP.
        Assert.Equal("Town.GRP", File.ReadAllText(Path.Combine(maps, "Town", "Town", "Town.GRP")))
        Assert.Equal("Town", pelritoUtils.GetSetting("MASTERORDER", Local("K-Overlay.txt")))
        Assert.Equal("Town", pelritoUtils.GetSetting("LEVEL1", Local("K-Overlay.txt")))
    End Sub

    <Fact>
    Public Sub UpdatesTheFormsWhenTheAuditDiffers()
        Assert.Equal("v2", File.ReadAllText(Local("Forms", "Audit.txt")))
        Assert.True(File.Exists(Local("Forms", "TREE.JSN")))
        Assert.False(File.Exists(Local("Forms", "OLD.JSN")))
        ' The stale form ends up somewhere below Forms/Legacy, hence the recursive search.
        Assert.Single(Directory.GetFiles(Local("Forms", "Legacy"), "OLD.JSN", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub MapSyncFetchesTheMappingFolder()
        Dim maps = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "OS DATA")
        Assert.Equal("region", File.ReadAllText(Path.Combine(maps, "Region", "Region.GRP")))
    End Sub

    <Fact>
    Public Sub FinishesWithTheMarkerAndClosesOnOK()
        ' Compared with the status saved before any test clicked the form.
        Assert.Equal("Sync Complete", _sync.StatusAtEnd)
        Assert.True(File.Exists(Local("temp", "SyncFinished.MRK")))
        Dim f = _sync.Form
        ' When the sync finishes, the abort link reads OK.
        Assert.Equal("OK", f.mylnkAbort.GetText())
        ' The first click on OK shows the send summary and leaves the form open.
        Raise(f.mylnkAbort, "myClickableLabel_Click")
        Assert.True(f.lblSendSummary.Visible)
        ' The second click closes the form, and on closing it removes the SyncProcess.txt lock.
        Raise(f.mylnkAbort, "myClickableLabel_Click")
        Assert.True(WaitFor(Function() f.IsDisposed))
        Assert.False(File.Exists(Local("temp", "SyncProcess.txt")))
    End Sub
End Class
