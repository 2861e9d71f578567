' The rules of velsaRia.pelritoUtils that every program's settings and data rest on.
Public Class UtilsTests
    <Fact>
    Public Sub SettingsAreWrittenAndReadAsKeyValueLines()
        FreshConfig("COMPANY:""Acme"",", "USER:""Bob"",")
        ' Keys match regardless of case.
        Assert.Equal("Acme", pelritoUtils.GetConfigSetting("company"))
        pelritoUtils.SetConfigSetting("USER", "Ann")
        pelritoUtils.SetConfigSetting("LOGIN", "Required")
        Assert.Equal("Ann", pelritoUtils.GetConfigSetting("USER"))
        Assert.Equal("Required", pelritoUtils.GetConfigSetting("LOGIN"))
        ' An existing key is rewritten in place and a new one is appended, each as KEY:"value",
        ' followed by a line feed.
        Assert.EndsWith("USER:""Ann""," & vbLf & "LOGIN:""Required""," & vbLf, File.ReadAllText(Path.Combine(Daldarix, "K-Config.txt")))
        Assert.Equal("", pelritoUtils.GetConfigSetting("MISSING"))
        ' Both sides are converted to backslashes so the check holds under either path style.
        Assert.Equal(Path.Combine(Daldarix, "temp").Replace("/", "\"), pelritoUtils.GetTempFolder().Replace("/", "\"))
    End Sub

    <Fact>
    Public Sub CsvFieldsAreCountedFromZero()
        Assert.Equal("b", pelritoUtils.getCSVField(1, "a,b,c"))
        Assert.Equal("c", pelritoUtils.getCSVField(2, "a,b,c"))
        ' Indexes start at 0, and one past the last field gives an empty string rather than an
        ' error.
        Assert.Equal("", pelritoUtils.getCSVField(3, "a,b,c"))
        ' The optional third argument sets the separator.
        Assert.Equal("x", pelritoUtils.getCSVField(1, "1\x\y", "\"))
        ' Returns the field at the index and everything after it.
        Assert.Equal("b,c", pelritoUtils.getCSVRemainingFields(1, "a,b,c"))
        Assert.Equal(2.5, pelritoUtils.getCSVFieldN(1, "a,2.5"))
        ' A field that is not a number converts to 0.
        Assert.Equal(0, pelritoUtils.getCSVFieldI(0, "x,2"))
    End Sub

    <Fact>
    Public Sub JsonFieldsAreFoundUpdatedAndRemoved()
        Dim json = "{NAME:""Job 1"",STATUS:""Open"",PHOTO:""A.JPG""}"
        ' Keys are unquoted and are matched regardless of case.
        Assert.Equal("Open", pelritoUtils.ExtractJSONfield("status", json))
        Assert.Equal("", pelritoUtils.ExtractJSONfield("NOPE", json))
        ' The input here also has a trailing }, after the fields, and the update must still leave
        ' both fields readable.
        Dim updated = pelritoUtils.UpdateJSONField("STATUS", "Done", "{NAME:""Job 1"",STATUS:""Open"",},")
        Assert.Equal("Done", pelritoUtils.ExtractJSONfield("STATUS", updated))
        Assert.Equal("Job 1", pelritoUtils.ExtractJSONfield("NAME", updated))
        Assert.Equal("", pelritoUtils.ExtractJSONfield("STATUS", pelritoUtils.RemoveJSONfield("STATUS", json)))
        Assert.Equal({"NAME", "STATUS", "PHOTO"}, pelritoUtils.ExtractJSONFieldNames(json).ToArray())
        ' Returns what follows the named field, or an empty string when that field is the last.
        Assert.Equal("STATUS:""Open""", pelritoUtils.ExtractJSONRemainingfields("NAME", "NAME:""Job 1"",STATUS:""Open"""))
        Assert.Equal("", pelritoUtils.ExtractJSONRemainingfields("STATUS", "NAME:""Job 1"",STATUS:""Open"""))
    End Sub

    <Fact>
    Public Sub InstallSymbolsAreCopiedIntoANewFormsSymbolsFolder()
        FreshConfig()
        Dim symbols = Path.Combine(AppDir, "install", "Symbols")
        Directory.CreateDirectory(symbols)
        File.WriteAllText(Path.Combine(symbols, "TREE.BMP"), "bmp")
        Try
            pelritoUtilsMobile.EnsurePostInstallationFilesInPlace()
        Finally
            ' The source folder is removed in Finally so a failed copy cannot leave it under the
            ' program folder.
            Directory.Delete(symbols, True)
        End Try
        Assert.Equal("bmp", File.ReadAllText(Path.Combine(Daldarix, "Forms", "Symbols", "TREE.BMP")))
    End Sub
End Class
