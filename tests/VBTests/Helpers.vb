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

    ''' <summary>Runs a program's start, closing its forms (after looking at them) once its message loop idles.</summary>
    Public Sub RunUntilIdle(start As Action, Optional look As Action(Of Form) = Nothing)
        WhileIdle(start, Sub()
                             For Each f In Application.OpenForms.Cast(Of Form).ToList()
                                 If look IsNot Nothing Then look(f)
                                 f.Close()
                             Next
                         End Sub)
    End Sub

    ''' <summary>Runs an action, answering each modal dialog it opens with the named button (or closing it).</summary>
    Public Sub AnswerDialogs(start As Action, answer As String)
        WhileIdle(start, Sub()
                             For Each d In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList()
                                 Dim b = d.Controls.OfType(Of Button)().FirstOrDefault(Function(x) x.Text.Replace("&", "") = answer)
                                 If b IsNot Nothing Then b.PerformClick() Else d.Close()
                             Next
                         End Sub)
    End Sub

    Private Sub WhileIdle(start As Action, onIdle As Action)
        Dim handler As EventHandler = Sub() onIdle()
        AddHandler Application.Idle, handler
        Try
            start()
        Finally
            RemoveHandler Application.Idle, handler
        End Try
    End Sub

    ''' <summary>Waits until the condition holds, pumping the forms' messages, for at most the given seconds.</summary>
    Public Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 15) As Boolean
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        Do Until condition()
            If DateTime.Now > deadline Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
        Return True
    End Function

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

''' <summary>The tracker stand-in, started on a free port on 127.0.0.1 for one test.</summary>
Public Class TrackerStandIn
    Implements IDisposable
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Public ReadOnly Url As String
    Private ReadOnly _process As Process

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Url = "http://127.0.0.1:" & port & "/"
        _process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDir, "TrackerServer.exe") & """ " & port & " """ & Folder & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        _process.StandardOutput.ReadLine()
    End Sub

    Public ReadOnly Property Log As String
        Get
            Dim f = Path.Combine(Folder, "tracker.log")
            Return If(File.Exists(f), File.ReadAllText(f), "")
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        _process.Kill()
        _process.WaitForExit()
    End Sub
End Class

Public Module Reflect
    ''' <summary>A private field of a form, as its own code sees it.</summary>
    Public Function Field(target As Object, name As String) As Object
        Return target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(target)
    End Function
End Module

Public Module Keypad
    ''' <summary>Taps the keypad's keys, one for each character (or the one key named whole when asked).</summary>
    Public Sub Press(sip As pelrito.pelritoSIPControl, keys As String, Optional whole As Boolean = False)
        For Each key In If(whole, {keys}, keys.Select(Function(c) c.ToString()).ToArray())
            Dim button = sip.Controls.OfType(Of pelrito.mButton)().First(Function(b) b.lblExtraText.Text = key AndAlso b.Visible)
            Raise(button, "mButton_Click")
        Next
    End Sub

    ''' <summary>The messages 013 queued for the tracker in Daldarix/Cache.</summary>
    Public Function QueuedMessages() As String
        Return String.Join(vbLf, Directory.GetFiles(Path.Combine(Daldarix, "Cache"), "P*.msg").Select(Function(f) File.ReadAllText(f)))
    End Function

    ''' <summary>Ends the processes started from the program folder under this name; True when there was one.</summary>
    Public Function EndStarted(exe As String) As Boolean
        Dim found = False
        For Each p In Process.GetProcesses()
            Dim cmd = ""
            Try
                cmd = File.ReadAllText("/proc/" & p.Id & "/cmdline")
            Catch
            End Try
            If cmd.Split(ChrW(0)).Any(Function(arg) arg.StartsWith(AppDir) AndAlso arg.EndsWith(exe)) Then
                found = True
                p.Kill()
            End If
        Next
        Return found
    End Function
End Module
