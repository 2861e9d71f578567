' 011 VeldeVex: the boot launcher's choice.
Public Class LauncherTests
    ''' <summary>
    ''' Raises the launcher's load handler once and disposes the form, so each test only checks what
    ''' that load started.
    ''' </summary>
    Private Shared Sub Launch()
        Dim f As New VeldeVex.Form1
        Raise(f, "Form1_Load")
        f.Dispose()
    End Sub

    <Fact>
    Public Sub StartsTheMainProgramWithoutKConfig()
        FreshConfig()
        Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "K-matic"))
        Launch()
        Assert.Contains("k-mobile.exe", Started("k-mobile.exe"))
    End Sub

    <Fact>
    Public Sub StartsTheSplashWhenKConfigExists()
        FreshConfig()
        Dim kmatic = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "K-matic")
        Directory.CreateDirectory(kmatic)
        ' The file is empty, so its presence alone is what switches the launcher to the splash.
        File.WriteAllText(Path.Combine(kmatic, "K-Config.TXT"), "")
        Launch()
        Assert.True(WaitFor(Function() EndStarted("pelritoDeviceSplash.exe")))
        ' It is deleted before the last assertion so a failure there cannot leave it behind for
        ' other tests.
        File.Delete(Path.Combine(kmatic, "K-Config.TXT"))
        Assert.DoesNotContain("k-mobile.exe", Started())
    End Sub
End Class
