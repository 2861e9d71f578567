' The servers a sync talks to on this machine: Debian's pyftpdlib on 127.0.0.1:21 (the company's
' files, and the update server's under its own login) and the tracker stand-in answering the ping.
Imports System.IO.Compression

Public Class SyncServers
    Implements IDisposable
    ''' <summary>
    ''' A unique folder under the system temp path that serves as the full-rights FTP root; Updates
    ''' is a sibling folder with "-updates" appended to the same name.
    ''' </summary>
    Public ReadOnly Company As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Public ReadOnly Updates As String = Company & "-updates"
    ''' <summary>
    ''' Started as part of field initialisation, so Url is known before Config is ever called.
    ''' </summary>
    Public ReadOnly Tracker As New TrackerStandIn
    Private ReadOnly _ftp As Process

    Public Sub New()
        Directory.CreateDirectory(Company)
        Directory.CreateDirectory(Updates)
        ' The server script is written next to the Company folder, not inside it, so it never
        ' shows up as a company file.
        Dim script = Company & ".py"
        ' Two logins: the first has full rights on Company (argv[1]); the second can only list and
        ' read Updates (argv[2]).
        File.WriteAllText(script, String.Join(vbLf,
            "import sys",
            "from pyftpdlib.authorizers import DummyAuthorizer",
            "from pyftpdlib.handlers import FTPHandler",
            "from pyftpdlib.servers import FTPServer",
            "a = DummyAuthorizer()",
            "a.add_user('acme', 'secret', sys.argv[1], perm='elradfmwMT')",
            "a.add_user('YOUR_FTP_USERNAME', 'YOUR_FTP_PASSWORD', sys.argv[2], perm='elr')",
            "FTPHandler.authorizer = a",
            "FTPServer(('127.0.0.1', 21), FTPHandler).serve_forever()"))
        ' The two roots are passed quoted as the script's arguments, in the order its sys.argv
        ' reads them.
        _ftp = Process.Start(New ProcessStartInfo("/usr/bin/python3", $"""{script}"" ""{Company}"" ""{Updates}""") With {.UseShellExecute = False, .RedirectStandardError = True})
        ' Polls for up to 15 seconds until a TCP connection to port 21 succeeds; the fixture fails
        ' if the server never listens.
        Assert.True(WaitFor(Function()
                                Try
                                    Using c As New Net.Sockets.TcpClient("127.0.0.1", 21)
                                        Return True
                                    End Using
                                Catch
                                    Return False
                                End Try
                            End Function))
    End Sub

    ''' <summary>K-Config for a cloud sync against these servers.</summary>
    Public Function Config(ParamArray more() As String) As String()
        Return {"SYNC:""Cloud"",", "COMPANY:""Acme"",", "USERNAME:""Bob"",", "DEVICE:""D1"",", "FTPHOST:""127.0.0.1"",", "FTPPORT:""21"",",
                "FTPUSER:""acme"",", "FTPPASS:""secret"",", "UPDATEHOST:""" & Tracker.Url.Substring(7).TrimEnd("/"c) & ""","}.Concat(more).ToArray()
    End Function

    ''' <summary>A file on the company's FTP server (or under another root).</summary>
    Public Function Put(name As String, text As String, Optional root As String = Nothing) As String
        ' With no root given, the file goes under Company; missing parent folders are created
        ' first, and the full path is returned.
        Dim f = Path.Combine(If(root, Company), name)
        Directory.CreateDirectory(Path.GetDirectoryName(f))
        File.WriteAllText(f, text)
        Return f
    End Function

    Public Shared Sub Zip(file As String, ParamArray entries() As String)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Using z = ZipFile.Open(file, ZipArchiveMode.Create)
            For Each e In entries
                ' Each entry's content is its own name, e.g. "Resources/new.png" holds that text,
                ' which is what the tests compare against after unpacking.
                Using w As New StreamWriter(z.CreateEntry(e).Open())
                    w.Write(e)
                End Using
            Next
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill is followed by WaitForExit so the FTP process is gone before the tracker is
        ' stopped.
        _ftp.Kill()
        _ftp.WaitForExit()
        Tracker.Dispose()
    End Sub
End Class

Public Module SyncRun
    ''' <summary>Opens K-Sync and lets its own timers run its stages until it finishes (or stops).</summary>
    Public Function RunSync(Optional seconds As Integer = 120) As velsaRia.frmSync
        ' These folders are created before the form opens, because a fresh config has only temp
        ' and Cache.
        Directory.CreateDirectory(Path.Combine(Daldarix, "OutBox"))   ' the folders an installed device has
        Directory.CreateDirectory(Path.Combine(Daldarix, "inbox"))
        Dim f As New velsaRia.frmSync
        ' Show does not block; WaitFor pumps messages so the form's timers fire and move it
        ' through its stages.
        f.Show()
        ' Stops at whichever comes first: the form closed, the retry timer running, the finish
        ' marker written, or the timeout. The result is not checked, so callers assert on the
        ' state themselves.
        WaitFor(Function() f.IsDisposed OrElse f.TimerAutoRetry.Enabled OrElse File.Exists(Path.Combine(Temp, "SyncFinished.MRK")), seconds)

        Return f
    End Function

    Public Function Stage(f As velsaRia.frmSync) As Integer
        ' Read by reflection from the form's private field; the tests compare it with stage
        ' numbers such as 2 after a failed connection.
        Return CInt(Field(f, "_iStage"))
    End Function

    Public Function Job(name As String, ParamArray lines() As String) As String
        Dim f = Path.Combine(Daldarix, "MobileData", name, name & ".JFL")
        Directory.CreateDirectory(Path.GetDirectoryName(f))
        ' Each line is written followed by CRLF, e.g. two lines give "a" CRLF "b" CRLF; the path
        ' is returned for use in CURRENTJOB or a .lnk.
        File.WriteAllText(f, String.Join("", lines.Select(Function(l) l & vbCrLf)))
        Return f
    End Function
End Module
