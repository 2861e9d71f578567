' 006 velsaVio: copies Patches/<version> over the program folder.
Public Class PatchTests
    <Fact>
    Public Sub CopiesThePatchOverTheProgramFolder()
        ' Version 2.1.0 maps to the folder Patches\210, with the dots dropped, and every folder
        ' under it is copied into the program folder.
        FreshConfig("VERSIONREQUIRED:""2.1.0"",")
        Dim patch = Path.Combine(Temp, "Patches", "210", "patchtest")
        Directory.CreateDirectory(patch)
        File.WriteAllText(Path.Combine(patch, "new.txt"), "v2.1.0")
        Dim f As New velsaVio.frmMain
        f.Show()
        ' Showing the form arms the timer, and the copy happens on the tick.
        Assert.True(f.Timer1.Enabled)
        Raise(f, "Timer1_Tick")
        Dim copied = Path.Combine(AppDir, "patchtest", "new.txt")
        Assert.Equal("v2.1.0", File.ReadAllText(copied))
        Assert.True(f.btnComplete.Visible)
        ' The copied folder is removed so the program folder ends as it began.
        Directory.Delete(Path.GetDirectoryName(copied), True)
        Raise(f, "btnComplete_Click")
        Assert.Contains("k-Mobile.exe", Started("k-Mobile.exe"))
        Assert.True(f.IsDisposed)
    End Sub

    <Fact>
    Public Sub ClosesAtOnceWithoutAVersion()
        FreshConfig()
        Dim f As New velsaVio.frmMain
        f.Show()
        ' With no VERSIONREQUIRED set, the form disposes itself as soon as it is shown.
        Assert.True(f.IsDisposed)
    End Sub
End Class
