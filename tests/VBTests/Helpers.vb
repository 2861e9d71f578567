' Shared by the VB tests: the suite's folders under the scratch HOME, files, waiting, private handlers.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Helpers
    Public ReadOnly Property Daldarix As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Daldarix")
        End Get
    End Property

    Public ReadOnly Property Temp As String
        Get
            Return Path.Combine(Daldarix, "temp")
        End Get
    End Property

    Public ReadOnly Property AppDir As String
        Get
            Return pelritoUtils.getAppPath()
        End Get
    End Property

    ''' <summary>Starts each test on an empty Daldarix folder with the given K-Config lines.</summary>
    Public Sub FreshConfig(ParamArray settings() As String)
        If Directory.Exists(Daldarix) Then Directory.Delete(Daldarix, True)
        Directory.CreateDirectory(Temp)
        Directory.CreateDirectory(Path.Combine(Daldarix, "Cache"))
        File.WriteAllText(Path.Combine(Daldarix, "K-Config.txt"), String.Join("", settings.Select(Function(s) s & vbLf)))
        File.Delete(Path.Combine(AppDir, "started.log"))
    End Sub

    ''' <summary>Calls a form's private handler as its event would.</summary>
    Public Sub Raise(target As Object, handler As String, Optional e As EventArgs = Nothing)
        target.GetType().GetMethod(handler, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(target, {target, If(e, EventArgs.Empty)})
    End Sub

    ''' <summary>What the program stand-ins logged: the names and arguments they were started with.</summary>
    Public Function Started(Optional waitFor As String = Nothing) As String
        Dim log = Path.Combine(AppDir, "started.log")
        Dim deadline = DateTime.Now.AddSeconds(15)
        Do
            Dim s = If(File.Exists(log), File.ReadAllText(log), "")
            If waitFor Is Nothing OrElse s.Contains(waitFor) OrElse DateTime.Now > deadline Then Return s
            Threading.Thread.Sleep(100)
        Loop
    End Function
End Module
