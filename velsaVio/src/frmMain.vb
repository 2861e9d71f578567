''' <summary>
''' Applies a patch stored under the temp folder. On load it reads the required version from config
''' and strips its dots; a non-empty result starts a timer whose tick copies that version's patch
''' folder, recursively, into the application folder while showing each file name. If an existing
''' file cannot be deleted, it writes a reboot marker, launches the splash app on non-PC devices and
''' closes. Otherwise a Complete button appears, which starts the main app and closes the form.
''' </summary>
Public Class frmMain
    Dim _sNewVer As String
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        _sNewVer = pelritoUtils.GetConfigSetting("VERSIONREQUIRED")
        ' For example "1.2.3" becomes "123", the name of the patch subfolder CopyAppFiles reads.
        _sNewVer = _sNewVer.Replace(".", "")
        ' An empty setting gives no version to install, so the form closes without copying
        ' anything.
        If _sNewVer = "" Then
            Close()
            Exit Sub
        End If
        Timer1.Enabled = True
    End Sub

    Private Sub CopyFullFolderStructure(ByVal sSource As String, ByVal sTarget As String)

        Dim sFiles() As String
        Dim sFolders() As String
        Dim sFolder As String
        Dim sFile As String
        Dim sTargetFile As String
        If Not System.IO.Directory.Exists(sSource) Then Exit Sub
        sFolders = System.IO.Directory.GetDirectories(sSource)
        ' Subfolders are handled depth-first, each into a same-named folder under the target,
        ' before this folder's own files.
        For Each sFolder In sFolders
            CopyFullFolderStructure(sFolder, sTarget + "\" + System.IO.Path.GetFileName(sFolder))
        Next
        sFiles = System.IO.Directory.GetFiles(sSource)
        System.IO.Directory.CreateDirectory(sTarget)
        For Each sFile In sFiles
            lblFile.Text = System.IO.Path.GetFileName(sFile)
            lblFile.Refresh()
            pelritoUtils.pauseForMilliSecs(100)
            sTargetFile = sTarget + "\" + System.IO.Path.GetFileName(sFile)
            ' An existing target is deleted before copying; if deletion fails, the copy stops here
            ' and falls back to a reboot.
            If (System.IO.File.Exists(sTargetFile)) Then
                If (Not pelritoUtils.DeleteFile(sTargetFile)) Then
                    MessageBox.Show("Unable to quick update, a Reboot is required", "Patch", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    pelritoUtils.WriteCompleteFile(pelritoUtils.GetTempFolder + "\PowerDown.mrk", "REBOOT")
                    Dim strSplashApp As String
                    strSplashApp = pelritoUtils.getAppPath + "\pelritoDeviceSplash.exe"
                    If Not pelritoUtils.isPC Then
                        pelritoUtils.StartNewApp(strSplashApp, "", True, False, False)
                    End If

                    Me.Close()
                    Exit Sub

                End If
            End If
            pelritoUtils.CopyFile(sFile, sTargetFile)
        Next
    End Sub

    Private Sub CopyAppFiles(ByVal sVer As String)

        'copy local version
        Dim sFolder As String
        sFolder = pelritoUtils.GetTempFolder + "\Patches\" + sVer
        CopyFullFolderStructure(sFolder, pelritoUtils.getAppPath)
        lblFile.Visible = False
        lblProgress.Visible = False
        btnComplete.Visible = True
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' The timer is disabled first so the copy runs only once.
        Timer1.Enabled = False
        CopyAppFiles(_sNewVer)

    End Sub

    Private Sub btnComplete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnComplete.Click
        Dim strApp As String
        strApp = pelritoUtils.getAppPath + "\k-Mobile.exe"
        pelritoUtils.StartNewApp(strApp, "", True, False, False)

        Me.Close()


    End Sub
End Class
