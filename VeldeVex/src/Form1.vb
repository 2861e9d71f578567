' Launches one of two executables that sit beside the running assembly, then closes its own form
' as soon as the form is shown. Which executable it starts depends on whether a config file exists
' in a data folder. That folder comes from a one-line redirect file next to the assembly when not
' running on WinCE and the named directory exists. Otherwise it is a "K-matic" subfolder of the
' user's Personal folder.
Imports System.IO

Public Class Form1

    Public Shared Sub Main()
        Application.Run(My.Forms.Form1)
    End Sub

    Private Function StartNewApp(ByVal strEXE As String) As Boolean
        Dim info As New ProcessStartInfo
        ' Backslashes become the platform separator so that GetDirectoryName can split the path,
        ' and the executable runs with its own folder as its working directory.
        strEXE = strEXE.Replace("\"c, System.IO.Path.DirectorySeparatorChar)

        info.FileName = strEXE

        info.Arguments = ""

        info.WorkingDirectory = System.IO.Path.GetDirectoryName(strEXE)
        Try

            Process.Start(info)
        Catch
            ' Any start failure yields False, and Form1_Load ignores that result.
            Return False
        End Try

        Return True
    End Function
    Function GetMyDocsFolder() As String
        Try
            Dim mydocs As New DirectoryInfo( _
                Environment.GetFolderPath( _
                Environment.SpecialFolder.Personal))
            Return mydocs.FullName
        Catch
            ' If the lookup fails, the empty result makes GetMyKmaticFolder return just
            ' "\K-matic".
            Return ""
        End Try
    End Function
    Function isPC() As Boolean
        Dim os As OperatingSystem = Environment.OSVersion
        ' Only WinCE counts as non-PC; every other platform enables the redirect lookup.
        If os.Platform = PlatformID.WinCE Then
            Return False
        End If
        Return True
    End Function
    Shared Function ReadCompleteFile(ByVal sFile As String) As String
        Dim sRet As String = ""
        ' A missing file gives an empty string instead of an exception.
        If File.Exists(sFile) = False Then
            Return sRet
        End If
        Dim oReader As StreamReader
        oReader = New StreamReader(sFile)
        sRet = oReader.ReadToEnd
        oReader.Close()
        Return sRet
    End Function

    Function GetMyKmaticFolder() As String
        If isPC() Then

            Dim sFileRedirect As String = getAppPath() + "\" + "Redirect.txt"
            If File.Exists(sFileRedirect) Then
                Dim sRedirectFolder As String = ReadCompleteFile(sFileRedirect)
                ' Only NewLine sequences are removed, so "D:\Data" followed by a newline becomes
                ' "D:\Data", but trailing spaces would make Directory.Exists fail.
                sRedirectFolder = sRedirectFolder.Replace(Environment.NewLine, "")
                If Directory.Exists(sRedirectFolder) Then
                    Return sRedirectFolder
                End If
            End If
        End If

        Return GetMyDocsFolder() + "\" + "K-matic"
    End Function
    Private Function getAppPath() As String
        Dim Obj As Reflection.Module = Reflection.Assembly.GetExecutingAssembly().GetModules()(0)
        Dim sAppPath As String
        sAppPath = System.IO.Path.GetDirectoryName(Obj.FullyQualifiedName)
        ' The trailing separator is trimmed so that callers appending "\" do not double it; for
        ' example, "C:\" becomes "C:".
        sAppPath = sAppPath.TrimEnd("\"c)
        Return sAppPath
    End Function

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If File.Exists(GetMyKmaticFolder() + "\" + "K-Config.TXT") Then
            StartNewApp(getAppPath() + "\" + "pelritoDeviceSplash.exe")
        Else
            StartNewApp(getAppPath() + "\" + "k-mobile.exe")
        End If
        ' The form is closed in Shown, after loading completes, which ends the Application.Run
        ' loop for this main form.
        AddHandler Me.Shown, Sub() Me.Close()
    End Sub
End Class
