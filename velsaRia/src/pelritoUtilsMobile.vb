''' <summary>
''' Shared helpers for a mobile handheld that read and write registry string values, work out the
''' device model, and copy install-time files into the application's data folders without
''' overwriting them. EnsurePostInstallationFilesInPlace drives the install path: on a device it
''' first calls SetupAutoStart, which uses GetDeviceModel, SetMainAppIcon and FindAppNumber (all
''' built on GetRegistry and SetRegistry). It then copies files by pattern through CopyIfMissing.
''' The remaining methods launch the helper executables and report phone radio status from the
''' device's system-state API.
''' </summary>
Public Class pelritoUtilsMobile

    ''' <summary>
    ''' Opens the key read-only in one hive and returns "" when the key or value is missing or when
    ''' any exception occurs, so callers test for "" rather than catching errors.
    ''' </summary>
    Public Shared Function GetRegistry(ByVal bMachine As Boolean, ByVal sKey As String, ByVal sKeyName As String) As String


        Dim myKey As Microsoft.Win32.RegistryKey = Nothing
        Dim myValue As String = ""

        Try
            ' Exactly one of these two lines runs, so bMachine alone picks LocalMachine or
            ' CurrentUser.
            If bMachine Then myKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sKey, False)
            If Not bMachine Then myKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sKey, False)
            If Not (myKey Is Nothing) Then
                myValue = myKey.GetValue(sKeyName)
                If myValue Is Nothing Then
                    myValue = ""
                End If

                myKey.Close()
                myKey = Nothing
            End If
        Catch
        End Try
        GetRegistry = myValue

    End Function

    ''' <summary>
    ''' Returns True whenever the key opens for writing, even if nothing was written; returns False
    ''' only when the key is missing or an exception is swallowed.
    ''' </summary>
    Public Shared Function SetRegistry(ByVal bMachine As Boolean, ByVal sKey As String, ByVal sKeyName As String, sKeyValue As String) As Boolean


        Dim myKey As Microsoft.Win32.RegistryKey = Nothing
        Dim myValue As String = ""

        Try
            If bMachine Then myKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sKey, True)
            If Not bMachine Then myKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sKey, True)
            If Not (myKey Is Nothing) Then
                myValue = myKey.GetValue(sKeyName)
                ' Only an existing value is overwritten; a name that is not already present is
                ' never created.
                If myValue IsNot Nothing Then
                    myKey.SetValue(sKeyName, sKeyValue)
                End If

                myKey.Close()
                myKey = Nothing
                Return True
            End If
        Catch
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Probes several registry locations in order and returns the first non-empty result, or "" if
    ''' all are empty; e.g. if the first lookup is empty and Platform\Model holds "X", the result is
    ''' "X".
    ''' </summary>
    Public Shared Function GetDeviceModel() As String

        Dim myModel As String

        myModel = GetRegistry(True, "Software\Microsoft\ActiveSync", "DeviceModel")
        If myModel = "" Then myModel = GetRegistry(True, "Platform", "Model")
        If myModel = "" Then myModel = GetRegistry(True, "Software\Microsoft\CHome\GeoExplorer6000", "Layout")
        If myModel = "" Then
            myModel = GetRegistry(True, "Software\Microsoft\ActiveSync\OEM Links\geo-5t\", "description")
            ' This source's free-text description is mapped to a fixed model string so callers can
            ' compare it like the other sources.
            If myModel.StartsWith("Geo 5T") Then myModel = "GeoExplorer5T"
        End If
        Return myModel
    End Function

    ''' <summary>
    ''' Never overwrites an existing target and silently skips a missing source; the target folder
    ''' must already exist, because File.Copy does not create it and nothing here catches its
    ''' exception.
    ''' </summary>
    Private Shared Sub CopyIfMissing(ByVal sFile As String, sInstallSourceFolder As String, sTargetFolder As String)

        Dim sFileFullSource As String, sFileFullTarget As String

        sFileFullTarget = sTargetFolder & "\" & sFile
        If System.IO.File.Exists(sFileFullTarget) Then Exit Sub
        sFileFullSource = sInstallSourceFolder & "\" & sFile
        If Not System.IO.File.Exists(sFileFullSource) Then Exit Sub
        System.IO.File.Copy(sFileFullSource, sFileFullTarget)

    End Sub

    ''' <summary>
    ''' Scans numbered app slots 1 to 128 and returns the first slot number whose "name" equals the
    ''' given name, or "" if none matches.
    ''' </summary>
    Private Shared Function FindAppNumber(ByVal sNewAppName As String) As String

        For i As Integer = 1 To 128
            Dim sAppname As String = GetRegistry(True, "Software\Trimble\Home\Apps\" & i.ToString, "name")
            If sAppname = sNewAppName Then Return i.ToString
        Next
        Return ""

    End Function

    ''' <summary>
    ''' Points the home-screen user button at the named app's slot. It returns False if no button
    ''' setting exists or the app has no slot, and leaves the button alone if it already names this
    ''' app or any "k-" app. Example: Button_user "3", slot 3 named "Maps", app in slot 7, so "7" is
    ''' written.
    ''' </summary>
    Private Shared Function SetMainAppIcon(ByVal sAppName As String) As Boolean

        Dim sMainAppCurrentNr As String = GetRegistry(True, "Software\Trimble\Home", "Button_user")
        Dim sMainAppCurrentName As String

        If sMainAppCurrentNr = "" Then Return False
        sMainAppCurrentName = GetRegistry(True, "Software\Trimble\Home\Apps\" & sMainAppCurrentNr, "name")
        If sMainAppCurrentName = sAppName Or sMainAppCurrentName.StartsWith("k-") Then Return True

        Dim sAutoStartNr As String
        sAutoStartNr = FindAppNumber(sAppName)
        If sAutoStartNr = "" Then Return False
        SetRegistry(True, "Software\Trimble\Home", "Button_user", sAutoStartNr)
        Return True
    End Function

    Private Shared Sub SetupAutoStart(ByVal sInstallExtraPath As String)

        ' The button change is applied for just one model family; the shortcut copy below runs for
        ' every device.
        If GetDeviceModel.StartsWith("Geo 7X") Then SetMainAppIcon("k-mobile")

        ' A shortcut placed in the device startup folder is launched at boot; an existing one is
        ' kept.
        CopyIfMissing("AutoStartK.lnk", sInstallExtraPath, "\Windows\StartUp")

    End Sub

    Public Shared Sub EnsurePostInstallationFilesInPlace()

        Dim sExtraPath As String = pelritoUtils.getAppPath & "\install"
        ' Auto-start runs only on a non-PC device and gets the application's own install folder,
        ' before the storage-card folder can replace sExtraPath below.
        If Not pelritoUtils.isPC Then SetupAutoStart(sExtraPath)
        Dim sInstallSourceFolder As String = "\Storage Card\k-mobile\install"
        ' A storage-card install folder, when present, takes priority as the copy source for every
        ' pattern below.
        If System.IO.Directory.Exists(sInstallSourceFolder) Then
            sExtraPath = sInstallSourceFolder
        End If
        If Not System.IO.Directory.Exists(sExtraPath) Then Exit Sub

        Dim sFiles() As String = System.IO.Directory.GetFiles(sExtraPath, "K-*.TXT")

        Dim sFileFullSource As String, sFileFullTarget As String
        For Each sFileFullSource In sFiles
            CopyIfMissing(System.IO.Path.GetFileName(sFileFullSource), sExtraPath, pelritoUtils.GetMyDaldarixFolder)
        Next
        Dim sFiles2() As String = System.IO.Directory.GetFiles(sExtraPath, "*.DAT")
        For Each sFileFullSource In sFiles2
            CopyIfMissing(System.IO.Path.GetFileName(sFileFullSource), sExtraPath, pelritoUtils.GetMyDaldarixFolder)
        Next
        '' files for Templates installer
        Dim sFilesJson() As String = System.IO.Directory.GetFiles(sExtraPath, "*.JSN")
        For Each sFileFullSource In sFilesJson
            CopyIfMissing(System.IO.Path.GetFileName(sFileFullSource), sExtraPath, pelritoUtils.GetMyDaldarixFolder & "\Forms")
        Next
        '' files for ilU files
        Dim sFilesILu() As String = System.IO.Directory.GetFiles(sExtraPath, "*.ilu")
        For Each sFileFullSource In sFilesILu
            CopyIfMissing(System.IO.Path.GetFileName(sFileFullSource), sExtraPath, pelritoUtils.GetMyDaldarixFolder & "\Forms")
        Next
        Dim sExtraTemplatesPath As String = sExtraPath & "\Templates"
        If System.IO.Directory.Exists(sExtraTemplatesPath) Then
            ' Created first because CopyIfMissing cannot create missing target folders.
            System.IO.Directory.CreateDirectory(pelritoUtils.GetMyDaldarixFolder & "\Forms\Templates")
            Dim sFilesTemplate() As String = System.IO.Directory.GetFiles(sExtraTemplatesPath, "*.*")
            For Each sFileFullSource In sFilesTemplate
                CopyIfMissing(System.IO.Path.GetFileName(sFileFullSource), sExtraTemplatesPath, pelritoUtils.GetMyDaldarixFolder & "\Forms\Templates")
            Next
        End If

        Dim sExtraSymbolsPath As String = sExtraPath & "\Symbols"
        If System.IO.Directory.Exists(sExtraSymbolsPath) Then
            System.IO.Directory.CreateDirectory(pelritoUtils.GetMyDaldarixFolder & "\Forms\Symbols")
            ' Only bitmap files are taken from the symbols folder, unlike the templates folder,
            ' which copies all files.
            Dim sFilesTemplate() As String = System.IO.Directory.GetFiles(sExtraSymbolsPath, "*.BMP")
            For Each sFileFullSource In sFilesTemplate
                CopyIfMissing(System.IO.Path.GetFileName(sFileFullSource), sExtraSymbolsPath, pelritoUtils.GetMyDaldarixFolder & "\Forms\Symbols")
            Next
        End If

    End Sub


    '' note this is only for precision, details of other gps units are known to main kmobile manager
    Public Shared Sub ShowPrecisionApp()

        Dim bStartApp As Boolean = False
        ' Does nothing unless the GPSDRIVER setting equals PRECISION, compared case-insensitively.
        If pelritoUtils.GetConfigSetting("GPSDRIVER").ToUpper <> "PRECISION" Then Exit Sub

        ' A marker file means the helper is already running; it is sent a SHOWME instruction file
        ' and given three seconds to act on it.
        If IO.File.Exists(pelritoUtils.GetTempFolder & "\Precision.running") Then
            pelritoUtils.WriteCompleteFile(pelritoUtils.GetTempFolder & "\Precision.instruction", "SHOWME")
            pelritoUtils.pauseForSecs(3)
            ' If the instruction file still exists after the wait, the helper has not consumed it,
            ' so it is treated as unresponsive and the user may start a new one.
            If IO.File.Exists(pelritoUtils.GetTempFolder & "\Precision.instruction") Then

                If MessageBox.Show("Start New Precision Application", "Unexpected Shutdown", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1) = vbYes Then
                    '' explorer stuck on precision not working
                    bStartApp = True
                End If
            End If
        Else
            bStartApp = True
        End If

        If bStartApp Then
            Dim sPrecisionapp As String = pelritoUtils.getAppPath & "\Precision\K-Precision.exe"
            If Not IO.File.Exists(sPrecisionapp) Then
                MessageBox.Show("Precision App Not Found!" & Environment.NewLine & sPrecisionapp)
                Exit Sub
            End If
            pelritoUtils.StartNewApp(sPrecisionapp, "", True, False, False)
            ' The instruction is written again after launch so the new process also brings itself
            ' forward.
            pelritoUtils.WriteCompleteFile(pelritoUtils.GetTempFolder & "\Precision.instruction", "SHOWME")
        End If
    End Sub


    Public Shared Sub ShowLocationAPIApp()

        ' bStartApp starts as True and is never changed, so a launch is always attempted when the
        ' executable exists.
        Dim bStartApp As Boolean = True

        If bStartApp Then
            Dim sPrecisionapp As String = pelritoUtils.getAppPath & "\LocationAPI\win10LocationAPI.exe"
            If Not IO.File.Exists(sPrecisionapp) Then
                MessageBox.Show("Location App Not Found!" & Environment.NewLine & sPrecisionapp)
                Exit Sub
            End If
            pelritoUtils.StartNewApp(sPrecisionapp, "", True, False, False)
        End If
    End Sub

    Public Shared Function GetPhoneStatus(ByRef sConnection As String, ByRef iSignal As Integer) As Boolean


        ' On a PC it returns False and leaves both ByRef arguments unchanged.
        If pelritoUtils.isPC Then Return False
        sConnection = ""
        iSignal = 0
        Try
            ' Any failure reading system state lands in the Catch and returns False, possibly
            ' after some outputs were already set.
            Dim bPhoneOn As Boolean = System.Convert.ToBoolean(Microsoft.WindowsMobile.Status.SystemState.GetValue(Microsoft.WindowsMobile.Status.SystemProperty.PhoneRadio))
            Dim bCellOn As Boolean = System.Convert.ToBoolean(Microsoft.WindowsMobile.Status.SystemState.GetValue(Microsoft.WindowsMobile.Status.SystemProperty.PhoneCellular))
            iSignal = System.Convert.ToInt32(Microsoft.WindowsMobile.Status.SystemState.GetValue(Microsoft.WindowsMobile.Status.SystemProperty.PhoneNetworkSignalLevel))
            sConnection = "None"
            ' When the phone radio or the cellular radio is off, it reports "None" but keeps the
            ' signal level already read and still returns True.
            If Not bPhoneOn Or Not bCellOn Then
                Return True
            End If

            ' Buckets by signal level: up to 30 is Poor, 31 to 70 is Fair, above 70 is Good; e.g.
            ' 50 gives Fair.
            sConnection = "Poor"
            If iSignal > 30 Then sConnection = "Fair"
            If iSignal > 70 Then sConnection = "Good"
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

End Class
