''' <summary>
''' Provides the shared helpers the rest of the program calls for screen layout, file and folder
''' paths, settings, date text, checksums, sounds, process launching and job-file encryption. Most
''' paths start from GetMyDaldarixFolder, which resolves a redirect file or falls back to the
''' documents folder. Settings live in flat text files of Name:"value", pairs: GetSetting reads them
''' through ExtractJSONfield, and SetSetting writes by removing the old pair and appending the new
''' one. GetConfigSetting rereads K-Config.txt on every call, so helpers such as isELTARELConsole,
''' GetMyJobDataFolder and mkFOID each touch the disk. isPC splits behaviour between the desktop and
''' Windows CE paths, choosing the kernel32/winmm or coredll native calls. The class holds only two
''' shared fields, the pixel factor and the random generator; everything else persists through
''' files.
''' </summary>
Public Class pelritoUtils

    '------ GetSystemPowerStatus to determine the amount of battery left.
    '------ Test if on A/C
    Private Structure SYSTEM_POWER_STATUS
        ''' <summary>
        ''' Passed ByRef to the native GetSystemPowerStatus, so the fields must keep this order and
        ''' these sizes: four bytes followed by two 32-bit integers.
        ''' </summary>
        Dim ACLineStatus As Byte
        Dim BatteryFlag As Byte
        Dim BatteryLifePercent As Byte
        Dim Reserved1 As Byte
        Dim BatteryLifeTime As Integer
        Dim BatteryFullLifeTime As Integer
    End Structure

    ''' <summary>
    ''' Desktop-only native call used by GetBatteryStrength; it fills the structure and returns
    ''' False when the status cannot be read.
    ''' </summary>
    Private Declare Function GetSystemPowerStatus Lib "kernel32.dll" (ByRef pStatus As SYSTEM_POWER_STATUS) As Boolean

    ''' <summary>
    ''' Extended layout for the Windows CE call; the backup-battery fields repeat the
    ''' four-bytes-then-two-integers pattern and must keep this order for marshalling.
    ''' </summary>
    Private Structure SYSTEM_POWER_STATUS_EX
        Public ACLineStatus As Byte
        Public BatteryFlag As Byte
        Public BatteryLifePercent As Byte
        Public Reserved1 As Byte
        Public BatteryLifeTime As Integer
        Public BatteryFullLifeTime As Integer
        Public Reserved2 As Byte
        Public BatteryBackupFlag As Byte
        Public BackupBatteryLifePercent As Byte
        Public Reserved3 As Byte
        Public BackupBatteryLifeTime As Integer
        Public BackupBatteryFullLifeTime As Integer
    End Structure

    ''' <summary>
    ''' Compact Framework native call from coredll.dll, reached only when isPC is False;
    ''' GetBatteryStrength passes True for fUpdate so a fresh reading is requested.
    ''' </summary>
    Private Declare Function GetSystemPowerStatusEx Lib "coredll.dll" Alias "GetSystemPowerStatusEx" (ByRef pStatus As SYSTEM_POWER_STATUS_EX, ByVal fUpdate As Boolean) As Boolean
    '-------------

    'For Entire App - Not Form Specific


    Public Shared Function GetAppArea(ByVal bHeight As Boolean) As Integer
        ' On a PC an optional SCREENSIZE config value of the form width,height overrides the
        ' screen working area, so "800,600" gives 600 when bHeight is True and 800 otherwise. A
        ' value starting with F, an empty value or any non-PC device falls back to the primary
        ' screen working area. A value such as "800" gives a height of 0, because getCSVFieldI
        ' returns 0 for a missing field.
        Dim Ix As Integer = 0
        Dim sSafeArea As String = ""

        If isPC() Then
            sSafeArea = GetConfigSetting("SCREENSIZE")
        End If
        If (sSafeArea.StartsWith("F")) Then sSafeArea = ""

        If bHeight Then
            If (sSafeArea = "") Then
                Ix = Screen.PrimaryScreen.WorkingArea.Height
            Else
                Ix = getCSVFieldI(1, sSafeArea)
            End If
        Else
            If (sSafeArea = "") Then
                Ix = Screen.PrimaryScreen.WorkingArea.Width
            Else
                Ix = getCSVFieldI(0, sSafeArea)
            End If
        End If
        Return Ix
    End Function


    Public Shared Function isMETesting() As Boolean


        ' True only on a PC whose application folder path contains "Release"; the match is
        ' case-sensitive and may occur anywhere in the path.
        If isPC() = False Then Return False
        If getAppPath().Contains("Release") Then Return True
        Return False
    End Function

    Public Shared Function isLandscape() As Boolean
        ' Compares against the working area, which excludes taskbars, rather than the full screen
        ' bounds; a square or portrait area returns False.
        Dim r As Drawing.Rectangle = Screen.PrimaryScreen.WorkingArea
        If r.Width > Screen.PrimaryScreen.WorkingArea.Height Then
            Return True
        End If
        Return False
    End Function

    Public Shared Function hasKeyboard() As Boolean
        ' Desktops always report False; on a device the answer comes from orientation alone, with
        ' a landscape working area taken to mean a keyboard is present.
        If isPC() Then Return False
        Return isLandscape()
    End Function

    Public Shared Function isSplitView() As Boolean
        ' All three conditions must hold: a PC, a landscape working area and a working width of at
        ' least 800 pixels, so a width of 799 gives False.
        If isPC() = False Then Return False
        If isLandscape() = False Then Return False
        If Screen.PrimaryScreen.WorkingArea.Width < 800 Then Return False
        Return True
    End Function

    '------- END OF : For Entire App - Not Form Specific

    '-------- Color Functions -----------------------

    Public Shared Function GetColorFromName(ByVal sColor As String) As System.Drawing.Color
        ' Names are matched case-sensitively, so "red" falls through to the default. The custom
        ' name checked first maps to RGB 255,80,0 before the standard names are tried, and both
        ' spellings Fuchsia and Fuschia give the same colour.
        If sColor = "Daldarix" Then Return Color.FromArgb(255, 80, 0)
        Select Case sColor
            Case "Black" : Return Color.Black
            Case "White" : Return Color.White
            Case "Gray" : Return Color.Gray
            Case "Red" : Return Color.Red
            Case "Green" : Return Color.Green
            Case "Blue" : Return Color.Blue
            Case "Yellow" : Return Color.Yellow
            Case "Purple" : Return Color.Purple
            Case "Cyan" : Return Color.Cyan
            Case "Fuchsia" : Return Color.Fuchsia
            Case "Fuschia" : Return Color.Fuchsia
            Case "Navy" : Return Color.Navy
            Case "Teal" : Return Color.Teal
            Case "Lime" : Return Color.Lime
            Case "Olive" : Return Color.Olive
            Case "Maroon" : Return Color.Maroon
            Case "Silver" : Return Color.Silver

                'Other Colors
            Case "AliceBlue" : Return Color.AliceBlue
            Case "AntiqueWhite" : Return Color.AntiqueWhite
            Case "Aqua" : Return Color.Aqua
            Case "AquaMarine" : Return Color.Aquamarine
            Case "Azure" : Return Color.Azure
            Case "Beige" : Return Color.Beige
            Case "Bisque" : Return Color.Bisque
            Case "BlanchedAlmond" : Return Color.BlanchedAlmond

            Case "BlueViolet" : Return Color.BlueViolet
            Case "BurlyWood" : Return Color.BurlyWood
            Case "CadetBlue" : Return Color.CadetBlue
            Case "Chartreuse" : Return Color.Chartreuse
            Case "Chocolate" : Return Color.Chocolate
            Case "Coral" : Return Color.Coral
            Case "CornflowerBlue" : Return Color.CornflowerBlue
            Case "Cornsilk" : Return Color.Cornsilk
            Case "Crimson" : Return Color.Crimson
            Case "DarkBlue" : Return Color.DarkBlue
            Case "DarkCyan" : Return Color.DarkCyan
            Case "DarkGoldenRod" : Return Color.DarkGoldenrod
            Case "DarkGray" : Return Color.DarkGray
            Case "DarkGreen" : Return Color.DarkGreen
            Case "DarkKhaki" : Return Color.DarkKhaki
            Case "DarkMagenta" : Return Color.DarkMagenta
            Case "DarkOliveGreen" : Return Color.DarkOliveGreen
            Case "DarkOrange" : Return Color.DarkOrange
            Case "DarkOrchid" : Return Color.DarkOrchid
            Case "DarkRed" : Return Color.DarkRed
            Case "DarkSalmon" : Return Color.DarkSalmon
            Case "DarkSeaGreen" : Return Color.DarkSeaGreen
            Case "DarkSlateBlue" : Return Color.DarkSlateBlue
            Case "DarkSlateGray" : Return Color.DarkSlateGray
            Case "DeepPink" : Return Color.DeepPink
            Case "DarkTurquoise" : Return Color.DarkTurquoise
            Case "DarkViolet" : Return Color.DarkViolet
            Case "DeepSkyBlue" : Return Color.DeepSkyBlue
            Case "DimGray" : Return Color.DimGray
            Case "DodgerBlue" : Return Color.DodgerBlue
            Case "FireBrick" : Return Color.Firebrick
            Case "FloralWhite" : Return Color.FloralWhite
            Case "ForestGreen" : Return Color.ForestGreen
            Case "Gainsboro" : Return Color.Gainsboro
            Case "GhostWhite" : Return Color.GhostWhite
            Case "Gold" : Return Color.Gold
            Case "Goldenrod" : Return Color.Goldenrod
            Case "GreenYellow" : Return Color.GreenYellow
            Case "HoneyDew" : Return Color.Honeydew
            Case "HotPink" : Return Color.HotPink
            Case "IndianRed" : Return Color.IndianRed
            Case "Indigo" : Return Color.Indigo
            Case "Ivory" : Return Color.Ivory
            Case "Khaki" : Return Color.Khaki
            Case "Lavender" : Return Color.Lavender
            Case "LavenderBlush" : Return Color.LavenderBlush
            Case "LawnGreen" : Return Color.LawnGreen
            Case "LemonChiffon" : Return Color.LemonChiffon
            Case "LightBlue" : Return Color.LightBlue
            Case "LightCoral" : Return Color.LightCoral
            Case "LightCyan" : Return Color.LightCyan
            Case "LightGoldenrodYellow" : Return Color.LightGoldenrodYellow
            Case "LightGray" : Return Color.LightGray
            Case "LightGreen" : Return Color.LightGreen
            Case "LightPink" : Return Color.LightPink
            Case "LightSalmon" : Return Color.LightSalmon
            Case "LightSeaGreen" : Return Color.LightSeaGreen
            Case "LightSkyBlue" : Return Color.LightSkyBlue
            Case "LightSlateGray" : Return Color.LightSlateGray
            Case "LightSteelBlue" : Return Color.LightSteelBlue
            Case "LightYellow" : Return Color.LightYellow
            Case "Linen" : Return Color.Linen
            Case "MediumAquamarine" : Return Color.MediumAquamarine
            Case "MediumBlue" : Return Color.MediumBlue
            Case "MediumOrchid" : Return Color.MediumOrchid
            Case "MediumPurple" : Return Color.MediumPurple
            Case "MediumSeaGreen" : Return Color.MediumSeaGreen
            Case "MediumSpringGreen" : Return Color.MediumSpringGreen
            Case "MediumSlateBlue" : Return Color.MediumSlateBlue
            Case "MediumTurquoise" : Return Color.MediumTurquoise
            Case "MediumVioletRed" : Return Color.MediumVioletRed
            Case "MidnightBlue" : Return Color.MidnightBlue
            Case "MintCream" : Return Color.MintCream
            Case "MistyRose" : Return Color.MistyRose
            Case "Moccasin" : Return Color.Moccasin
            Case "NavajoWhite" : Return Color.NavajoWhite

            Case "OldLace" : Return Color.OldLace
            Case "OliveDrab" : Return Color.OliveDrab
            Case "Orange" : Return Color.Orange
            Case "OrangeRed" : Return Color.OrangeRed
            Case "Orchid" : Return Color.Orchid
            Case "PaleGoldenRod" : Return Color.PaleGoldenrod
            Case "PaleGreen" : Return Color.PaleGreen
            Case "PaleTurquoise" : Return Color.PaleTurquoise
            Case "PaleVioletRed" : Return Color.PaleVioletRed
            Case "PapayaWhip" : Return Color.PapayaWhip
            Case "PeachPuff" : Return Color.PeachPuff
            Case "Peru" : Return Color.Peru
            Case "Pink" : Return Color.Pink
            Case "Plum" : Return Color.Plum
            Case "PowderBlue" : Return Color.PowderBlue
            Case "RosyBrown" : Return Color.RosyBrown
            Case "RoyalBlue" : Return Color.RoyalBlue
            Case "SaddleBrown" : Return Color.SaddleBrown
            Case "Salmon" : Return Color.Salmon
            Case "SandyBrown" : Return Color.SandyBrown
            Case "SeaGreen" : Return Color.SeaGreen
            Case "SeaShell" : Return Color.SeaShell
            Case "Sienna" : Return Color.Sienna
            Case "SkyBlue" : Return Color.SkyBlue
            Case "SlateBlue" : Return Color.SlateBlue
            Case "SlateGray" : Return Color.SlateGray
            Case "Snow" : Return Color.Snow
            Case "SpringGreen" : Return Color.SpringGreen
            Case "SteelBlue" : Return Color.SteelBlue
            Case "Tan" : Return Color.Tan
            Case "Teal" : Return Color.Teal
            Case "Thistle" : Return Color.Thistle
            Case "Tomato" : Return Color.Tomato
            Case "Turquoise" : Return Color.Turquoise
            Case "Violet" : Return Color.Violet
            Case "Wheat" : Return Color.Wheat
            Case "WhiteSmoke" : Return Color.WhiteSmoke
            Case "YellowGreen" : Return Color.YellowGreen

        End Select


        ' Any unmatched name, including an empty one or one in the wrong case, gives Yellow rather
        ' than an error, so callers cannot tell a bad name from a real Yellow setting.
        Return Color.Yellow
    End Function

    Public Shared Function GetHeroColor() As Color
        ' Gives green 0,180,92 when the ELTAREL config flag is "1" or the application name
        ' contains "graf", and DarkOrange otherwise. VB's Or evaluates both sides, so the config
        ' file is read even when the name check alone would decide.
        If isELTARELConsole() Or isELTARELMobile() Then Return Color.FromArgb(0, 180, 92)
        Return Color.DarkOrange

    End Function

    '------- Convert K-Search Fields To Special Fields ------
    Public Shared Function GetSpecialFieldName(ByVal sFieldName As String) As String
        Dim sRes As String = ""
        ' The mapping file's presence gates everything: without K-SpecialFields.TXT the name comes
        ' back unchanged, even for the built-in company mapping below.
        If System.IO.File.Exists(GetMyDaldarixFolder() & "\K-SpecialFields.TXT") = False Then
            Return sFieldName
        End If


        Dim sCompany As String = velsaRia.pelritoUtils.GetConfigSetting("COMPANY")
        ' When the COMPANY setting starts with this prefix, five field names are mapped in code
        ' and take priority over the file; any other name still goes on to the file lookup.
        If sCompany.StartsWith("GALMEREX") Then
            If sFieldName = "UpRef" Then sRes = "Start MH Reference"
            If sFieldName = "UpDepth" Then sRes = "Start MH Depth"
            If sFieldName = "MHRef" Then sRes = "SUPP_REF"
            If sFieldName = "DnRef" Then sRes = "End MH Reference"
            If sFieldName = "DnDepth" Then sRes = "End MH Depth"

            If sRes <> "" Then Return sRes
        End If

        ' Looks the field name up as a key in the mapping file; a missing key gives "", so the
        ' original name is returned and unmapped fields pass through.
        sRes = GetSetting(sFieldName, GetMyDaldarixFolder() & "\K-SpecialFields.TXT")
        If sRes = "" Then Return sFieldName
        Return sRes
    End Function
    '--- Windows Low Res Support
    
    Private Shared iPixFactor As Integer = 1
    ''' <summary>
    ''' Acts as both setter and getter: a positive argument replaces the stored factor and returns
    ''' it, while zero or a negative value only reads it. The stored factor starts at 1.
    ''' </summary>
    Public Shared Function PixFactor(Optional ByVal Setfactor As Integer = 0) As Integer

        If Setfactor > 0 Then
            iPixFactor = Setfactor
            Return iPixFactor
        End If
        Return iPixFactor
    End Function

    Public Shared Sub PlaySoundFile(ByVal soundFile As String)

        ' A name without any backslash is treated as a resource file and resolved through
        ' GetMyMobileResourcesFile, which prefers the LowResResources folder on small screens; a
        ' full path is used as given.
        If (soundFile.IndexOf("\") < 0) Then soundFile = GetMyMobileResourcesFile(soundFile)
        ' Playback errors, including a missing native library or sound file, are swallowed, so a
        ' failed sound never interrupts the caller.
        Try
            If isPC() Then
                W32_PlaySound(soundFile, IntPtr.Zero, SND_FILENAME)
            Else
                WCE_PlaySound(soundFile, IntPtr.Zero, SND_FILENAME)
            End If
        Catch
        End Try
    End Sub


    'If Secs = 0 Then do not pause but just execute Application.DoEvents()

    Public Shared Sub pauseForSecs(ByVal dSecs As Double)
        ' Any value below one second, including fractions such as 0.5, does not wait at all but
        ' pumps pending messages once. Longer waits busy-poll the clock while calling
        ' Application.DoEvents, so the UI stays responsive but event handlers, including ones that
        ' call back into this code, can run during the pause.
        If dSecs < 1 Then
            Application.DoEvents()
            Exit Sub
        End If
        Dim dtStart As DateTime = DateTime.Now()
        Dim dtNow As DateTime

        Dim ts As System.TimeSpan
        Do
            Application.DoEvents()
            dtNow = DateTime.Now()
            ts = dtNow.Subtract(dtStart)
        Loop Until ts.TotalSeconds >= dSecs
    End Sub

    Public Shared Sub pauseForMilliSecs(ByVal dMilliSecs As Double)
        ' Unlike pauseForSecs there is no short-circuit: the Do…Loop Until body runs at least
        ' once, so zero or negative values still pump messages one time. The wait is a busy loop,
        ' so its accuracy depends on how often DateTime.Now advances and how long the DoEvents
        ' handlers take.
        Dim dtStart As DateTime = DateTime.Now()
        Dim dtNow As DateTime

        Dim ts As System.TimeSpan
        Do
            Application.DoEvents()
            dtNow = DateTime.Now()
            ts = dtNow.Subtract(dtStart)
        Loop Until ts.TotalMilliseconds >= dMilliSecs
    End Sub
    '=============================================================
    ' DALDARIX STANDARD FUNCTIONS
    '=============================================================
    ' These function are used in both Mapper and Field Data Collector
    '=============================================================
    '------------------------------
    ' PROJECT-WIZE METHODS and DECLARATIONS
    '-----------------------------

    <System.Runtime.InteropServices.DllImport("CoreDll.dll", EntryPoint:="PlaySound", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> _
                Private Shared Function WCE_PlaySound _
                        (<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef szSound As String, ByVal hMod As IntPtr, ByVal flags As Integer) As Integer
    End Function
    ''' <summary>
    ''' Desktop counterpart using the ANSI PlaySoundA export; both declarations receive
    ''' SND_FILENAME, so the string is read as a file path rather than an alias.
    ''' </summary>
    Private Declare Function W32_PlaySound Lib "winmm.dll" Alias "PlaySoundA" (ByVal lpszName As String, ByVal hModule As IntPtr, ByVal iSuspend As Integer) As Integer

    '  When set, play the sound identified by the pszSound parameter as a filename.
    Private Const SND_FILENAME = &H20000

    ''' <summary>
    ''' Sizes are given for high-resolution screens and halved when the working area is narrower
    ''' than 350 pixels; for example 25 becomes CInt(12.5), which rounds to even and gives 12.
    ''' </summary>
    Public Shared Function pixels(ByVal iHiResPixels As Integer) As Integer
        If Screen.PrimaryScreen.WorkingArea.Width < 350 Then
            Return CInt(iHiResPixels / 2)
        End If
        Return iHiResPixels
    End Function

    Public Shared Function isHighResMobile() As Boolean
        '--- assume PDA,PPC and Smartph until we hit an ANOMALY

        Dim os As OperatingSystem = Environment.OSVersion
        ' True only on Windows CE when pixels does not halve, that is when the working area is at
        ' least 350 wide; a 240-wide screen gives pixels(2) = 1 and so False. Desktops always
        ' return False.
        Dim i As Integer = os.Platform
        If i <> PlatformID.WinCE Then Return False

        If pixels(2) <> 2 Then Return False

        Return True


    End Function
    ''' <summary>
    ''' Low-resolution screens, detected by pixels halving 2 to 1, first look in LowResResources
    ''' beside the application and use that file only if it exists. Every other case, including a
    ''' missing low-res file, falls back to the Resources folder without checking that the file
    ''' exists there.
    ''' </summary>
    Public Shared Function GetMyMobileResourcesFile(ByVal sFile As String) As String

        '--- first try to find the image in the LowRes folder

        If pixels(2) <> 2 Then
            Dim sMyFile As String = IO.Path.Combine(getAppPath(), "LowResResources", sFile)
            If IO.File.Exists(sMyFile) Then Return sMyFile
        End If


        Return IO.Path.Combine(getAppPath(), "Resources", sFile)

    End Function
    Public Shared Sub PowerGPRS(ByVal iPowerMode As Integer)
        '------ WWANRadioPower.exe -a [|on|off]

        Dim sExe As String = getAppPath() & "\WWANRadioPower.exe"
        ' Mode 1 switches the radio on and mode 0 switches it off, neither waiting. Mode -1 cycles
        ' it: it runs the off command and then the on command, waiting for each, with a two-second
        ' pause between. Any other value does nothing, and so does a missing WWANRadioPower.exe,
        ' because StartNewApp checks that the file exists first.
        If iPowerMode = 1 Then
            StartNewApp(sExe, "-a on", True, False, True)
        Else
            If iPowerMode = 0 Then
                StartNewApp(sExe, "-a off", True, False, True)
            Else
                If iPowerMode = -1 Then
                    StartNewApp(sExe, "-a off", True, True, True)
                    pauseForSecs(2)
                    StartNewApp(sExe, "-a on", True, True, True)

                End If

            End If
        End If


    End Sub

    Public Shared Function ToDate(ByVal sVal As String) As DateTime
        ' When conversion fails, including on empty text, the result is one year before the
        ' current time rather than an error. Parsing follows the current culture, so the day-month
        ' order depends on the device settings.
        Dim dRes As DateTime = DateTime.Now.AddYears(-1)
        Dim ex As Exception
        Try
            dRes = Convert.ToDateTime(sVal)
        Catch ex
        End Try
        Return dRes
    End Function
    '------- End of Startup Section

    Private Sub FileReadEg(ByVal sFile As String)
        Dim sCopyMe As String
        Dim objReader As New System.IO.StreamReader(sFile)
        Do
            '--- assumes end of file is NULL
            sCopyMe = objReader.ReadLine()
            If sCopyMe Is Nothing Then
                Exit Do
            End If
        Loop

        '--- Using MSS File system, this leaves the file open. You must close manually
        objReader.Close()
    End Sub

    Public Shared Sub WriteCompleteFile(ByVal sFile As String, ByVal sContents As String)
        ' Replaces any existing file with the whole text. Every failure, such as a missing folder,
        ' is swallowed, and nothing tells the caller that the write did not happen.
        Try
            Dim objWriter As New System.IO.StreamWriter(sFile)

            objWriter.Write(sContents)
            objWriter.Close()
        Catch
        End Try
    End Sub
    Public Shared Function ReadCompleteFile(ByVal sFile As String) As String
        Dim sRes As String = ""
        Try
            ' A missing file and a read error both give an empty string, so callers cannot tell an
            ' empty file from a missing or unreadable one.
            If System.IO.File.Exists(sFile) = False Then Return sRes
            Dim objReader As New System.IO.StreamReader(sFile)
            sRes = objReader.ReadToEnd()
            objReader.Close()
        Catch
        End Try
        Return sRes
    End Function

    Public Shared Function AppendToFile(ByVal sFile As String, ByVal sLine As String) As Boolean

        Try
            ' Opens in append mode, creating the file if needed, and writes the line with a
            ' trailing newline. The Boolean is the only sign of failure because the exception is
            ' discarded.
            Dim objStreamWriter As New System.IO.StreamWriter(sFile, True)
            objStreamWriter.WriteLine(sLine)
            objStreamWriter.Close()
        Catch ex As Exception
            Return False
        End Try
        Return True

    End Function
    Public Shared Function ReadAllLines(ByVal sFile As String) As List(Of String)
        Dim aRes As New List(Of String)
        ' A missing file gives an empty list. Lines are read until ReadLine returns Nothing, so a
        ' trailing newline adds no empty entry, while blank lines in the middle are kept.
        If System.IO.File.Exists(sFile) = False Then Return aRes

        Dim sLine As String
        Dim objReader As New System.IO.StreamReader(sFile)
        Do

            sLine = objReader.ReadLine()

            If sLine Is Nothing Then
                Exit Do
            End If
            aRes.Add(sLine)
        Loop

        objReader.Close()

        Return aRes
    End Function

    Public Shared Function isPC() As Boolean
        Dim os As OperatingSystem = Environment.OSVersion
        Dim i As Integer = os.Platform
        ' Any platform other than Windows CE counts as a PC; this is the switch used throughout to
        ' choose desktop or Compact Framework behaviour.
        If i = PlatformID.WinCE Then Return False
        Return True


    End Function
    Public Shared Function getAppPath() As String
        'Use Reflection to get the Assembly info
        Dim Entry = System.Reflection.Assembly.GetExecutingAssembly()
        Dim sRes As String = System.IO.Path.GetDirectoryName(Entry.GetModules()(0).FullyQualifiedName)
        sRes.Trim("\")
        Return sRes
    End Function

    Public Shared Function getCharCount(ByVal sStr As String, ByVal sChar As String) As Integer
        Dim iCurrent As Integer, iStart As Integer
        Dim iCount As Integer = 0
        iStart = 0
        ' After each match the search restarts one character on rather than past the whole match,
        ' so overlapping matches count: "aaa" searched for "aa" gives 2.
        iCurrent = sStr.IndexOf(sChar, iStart)
        Do While iCurrent > -1
            iCount = iCount + 1
            iStart = iCurrent + 1
            iCurrent = sStr.IndexOf(sChar, iStart)
        Loop


        Return iCount
    End Function


    Public Shared Function getCSVField(ByVal iField As Integer, ByVal strline As String, Optional ByVal delim As String = ",") As String
        Dim isub As Long
        Dim result As String
        Dim i As Integer, iPrevlimSub As Integer

        result = ""

        ' Fields are zero-based. The loop walks forward to the delimiter before field iField, and
        ' if there are too few delimiters the field does not exist and "" is returned. For field 1
        ' of "800,600" the loop finds the comma at 3, no further comma sets isub to 7, and
        ' Substring(4, 3) gives "600".
        iPrevlimSub = -1
        For i = 1 To iField
            iPrevlimSub = strline.IndexOf(delim, iPrevlimSub + 1)
            If (iPrevlimSub = -1) Then Return result
        Next i

        isub = strline.IndexOf(delim, iPrevlimSub + 1)
        If isub = -1 Then isub = strline.Length()

        ' Steps past the delimiter by one character, so with a delimiter longer than one character
        ' the rest of the delimiter stays at the start of the field.
        Dim sTmp As String = strline.Substring(iPrevlimSub + 1, isub - iPrevlimSub - 1)
        result = sTmp

        getCSVField = result

    End Function

    Public Shared Function getCSVRemainingFields(ByVal iField As String, ByVal strLine As String, Optional ByVal delim As String = ",") As Object
        Dim result As String
        Dim i As Integer, iPrevlimSub As Integer

        ' Returns everything from field iField to the end of the line, delimiters included: field
        ' 1 of "a,b,c" gives "b,c", and a field past the last delimiter gives "". The count
        ' arrives as a String and is converted for the loop, so it must hold a number.
        result = ""
        iPrevlimSub = -1
        For i = 1 To iField
            iPrevlimSub = strLine.IndexOf(delim, iPrevlimSub + 1)
            If (iPrevlimSub = -1) Then Return ""
        Next i

        result = strLine.Substring(iPrevlimSub + 1)
        Return result

    End Function

    Public Shared Function getCSVFieldN(ByVal iField As Integer, ByVal strline As String, Optional ByVal delim As String = ",") As Double
        Try
            Dim s As String = getCSVField(iField, strline, delim)
            If s = "" Then Return 0
            ' Parses with the invariant culture, so "2.5" reads as 2.5 on any device. An empty or
            ' unparsable field gives 0, which callers cannot tell from a real zero.
            getCSVFieldN = Convert.ToDouble(s, Globalization.CultureInfo.InvariantCulture)
        Catch
            getCSVFieldN = 0
        End Try

    End Function
    Public Shared Function getCSVFieldI(ByVal iField As Integer, ByVal strline As String, Optional ByVal delim As String = ",") As Integer
        Try
            Dim s As String = getCSVField(iField, strline, delim)
            If s = "" Then Return 0
            ' Goes through ToInt, which accepts only whole numbers in the current culture, so
            ' "12.5" gives 0 rather than 12.
            getCSVFieldI = ToInt(s)
        Catch
            getCSVFieldI = 0
        End Try
    End Function

    '-------------------------------------
    ' Utility Function for running EXE's
    '-------------------------------------

    Public Shared Function StartNewApp(ByVal strEXE As String, ByVal strArg As String, Optional ByVal bCheckexists As Boolean = True, Optional ByVal bWait As Boolean = False, Optional ByVal bMinimized As Boolean = False) As Boolean
        ' With bCheckexists False the name need not be an existing file path, which lets callers
        ' pass a program found through the search path, such as notepad.
        If bCheckexists AndAlso Not System.IO.File.Exists(strEXE) Then Return False
        ' Backslashes become the platform separator, and only names ending in .exe get their own
        ' folder as the working directory.
        strEXE = strEXE.Replace("\"c, IO.Path.DirectorySeparatorChar)
        Dim oInfo As New Diagnostics.ProcessStartInfo
        oInfo.FileName = strEXE
        oInfo.Arguments = strArg
        If strEXE.ToLower().EndsWith(".exe") Then
            oInfo.WorkingDirectory = IO.Path.GetDirectoryName(strEXE)
        End If
        Try
            Dim oprocess = Diagnostics.Process.Start(oInfo)
            ' With bWait the calling thread blocks until the process ends; any exception while
            ' starting or waiting gives False.
            If bWait Then oprocess.WaitForExit()
        Catch
            Return False
        End Try
        Return True

    End Function

    Public Shared Function ToInt(ByVal sVal As String) As Integer
        Dim Ix As Integer = 0
        Try
            ' VB treats Nothing as equal to "", so both return 0 without parsing. Any conversion
            ' error, such as text or a value beyond the Int32 range, also gives 0.
            If sVal = "" Then Return 0
            Ix = Convert.ToInt32(sVal)
        Catch ex As Exception

        End Try
        Return Ix
    End Function
    Public Shared Function ToLong(ByVal sVal As String) As Long
        Dim Ix As Long = 0
        Try
            ' Same rules as ToInt, but over the 64-bit range.
            If sVal = "" Then Return 0
            Ix = Convert.ToInt64(sVal)
        Catch ex As Exception

        End Try
        Return Ix
    End Function

    Public Shared Function ToDouble(ByVal sVal As String) As Double
        Dim D As Double = 0
        Try
            ' Unlike getCSVFieldN this parses in the current culture, so the decimal separator
            ' depends on the device settings; failures give 0.
            If sVal = "" Then Return 0

            D = Convert.ToDouble(sVal)
        Catch ex As Exception

        End Try
        Return D
    End Function

    Public Shared Function UpdateJSONField(ByVal sFieldName As String, ByVal sNewValue As String, ByVal sJSON As String) As String


        Dim sText As String = sJSON
        ' An empty field name returns "" rather than the original text. The text handled is the
        ' flat Name:"value" format used by the settings and job header files, not general JSON.
        If sFieldName = "" Then Return ""

        Dim ix As Integer, iy As Integer, iz As Integer
        Dim bHasClosingCurlyBracket As Boolean = False
        Dim bHasOpeningCurlyBracket As Boolean = False

        '----- Remove any closing curly bracket
        If sText.EndsWith("},") Then
            ' A header line ends with "}," and starts with "{"; both are stripped here and
            ' restored at the end, so the edit works on the bare list of pairs.
            sText = sText.Substring(0, sText.Length() - 2)
            bHasClosingCurlyBracket = True
        End If

        If sText.StartsWith("{") Then
            sText = sText.Substring(1)
            bHasOpeningCurlyBracket = True
        End If


        ' A comma is prepended so every pair, including the first, is preceded by one, and
        ' searching for ",Name:" then cannot match the tail of a longer name. An exact-case search
        ' is tried before a case-insensitive one.
        Dim sSrchName As String = "," & sFieldName & ":"
        sText = "," & sText
        ix = sText.IndexOf(sSrchName)
        If ix = -1 Then ix = sText.ToLower.IndexOf(sSrchName.ToLower)

        '------ Removing Old Stuff
        If ix > -1 Then

            ' The old pair is cut from its leading comma through its closing quote, which assumes
            ' the value holds no quote. The new pair is always appended at the end, so the field
            ' moves: {A:"1",B:"2"}, with A set to 9 becomes {B:"2",A:"9"},.
            iy = sText.IndexOf("""", ix + 1)
            iz = sText.IndexOf("""", iy + 1)
            If iz > 0 Then
                Dim sNew As String = ""
                If iz < sText.Length - 1 Then sNew = sText.Substring(iz + 1)
                sText = sText.Substring(0, ix) & sNew
            End If

        End If
        ' Trim removes stray commas at both ends, including the one prepended above, before a
        ' single comma and the new pair are added.
        sText = sText.Trim(",") & "," & mkJSONpair(sFieldName, sNewValue)

        If bHasClosingCurlyBracket Then sText = sText & "},"
        If bHasOpeningCurlyBracket Then sText = "{" & sText

        Return sText
    End Function


    Public Shared Function ExtractJSONfield(ByVal sField As String, ByVal sJSON As String) As String
        ' Newlines are removed, leading braces trimmed and a comma prepended, so the first field
        ' matches ",Name:" like the others. The value is the text between the quote right after
        ' the colon and the next quote, so values cannot contain quotes.
        If sField = "" Then Return ""

        Dim sSrchName As String = "," & sField & ":"
        Dim sText As String = "," & sJSON.Replace(Environment.NewLine, "").Trim("{")

        Dim ix As Integer, iy As Integer

        ix = sText.IndexOf(sSrchName)
        If ix = -1 Then ix = sText.ToLower.IndexOf(sSrchName.ToLower)
        If ix = -1 Then Return ""
        ' Example: for {Name:"Job1",User:"Al"}, the search text is ,Name:"Job1",User:"Al"},.
        ' ",User:" is found at 12, ix moves to the opening quote at 18, the closing quote is at
        ' 21, and Substring(19, 2) gives "Al". A missing field or closing quote gives "".
        ix = ix + sSrchName.Length
        iy = sText.IndexOf("""", ix + 1)
        If iy = -1 Then Return ""

        Dim sRes As String = sText.Substring(ix + 1, iy - ix - 1)
        Return sRes

    End Function

    Public Shared Function ExtractJSONFieldNames(ByVal sJSON As String) As List(Of String)
        Dim sFields As New List(Of String)
        Dim ix As Integer = 0
        Dim iy As Integer

        ' Each name is the text from the current position up to the next colon, and the next name
        ' starts two characters after the following quote-comma pair. The last field ends without
        ' a quote-comma, so the loop stops after adding it. A newline or space before a name, as
        ' in files written by SetSetting, stays part of the name.
        If sJSON.StartsWith("{") Then ix = 1
        Dim sField As String

        Do
            iy = sJSON.IndexOf(":", ix)
            If iy = -1 Then Exit Do
            sField = sJSON.Substring(ix, iy - ix)
            sFields.Add(sField)
            '--- assume any string ends with <"> 
            ix = sJSON.IndexOf(""",", iy)
            If ix = -1 Then Exit Do
            ix = ix + 2

        Loop
        Return sFields
    End Function

    Public Shared Function ExtractJSONRemainingfields(ByVal sField As String, ByVal sJSON As String) As String

        ' Returns the text after the named field's closing quote and the one character that
        ' follows it, normally the comma, which leaves all later pairs. Unlike ExtractJSONfield
        ' the search has no leading comma, so the name is matched wherever it appears. A value
        ' that closes the text returns "".
        Dim ix As Integer = sJSON.IndexOf(sField & ":")
        If ix = -1 Then ix = sJSON.ToLower.IndexOf(sField.ToLower & ":")
        If ix = -1 Then Return ""
        ix = ix + (sField.Length) + 1

        Dim iy As Integer = sJSON.IndexOf("""", ix + 1)
        If iy = -1 Then Return ""
        If iy + 2 >= sJSON.Length Then Return ""

        Dim sRes As String = sJSON.Substring(iy + 2)
        Return sRes
    End Function
    Public Shared Function ExtractJSONListOfPhotos(ByVal sJSON As String) As List(Of String)
        Dim slRes As New List(Of String)


        Dim ix As Integer = 0
        Dim iy As Integer = 0
        Do
            ' Scans for the case-sensitive ".JPG" and takes the text from the last quote before it
            ' to the end of the extension, so lower-case .jpg names are not found. For
            ' Ph1:"A.JPG",Ph2:"B.JPG" the result is A.JPG and B.JPG; each prefix starts at 0, so
            ' the whole text before a match is searched backwards for that quote.
            iy = sJSON.IndexOf(".JPG", iy)
            If iy = -1 Then
                Return slRes
            End If
            iy = iy + 4 ' end of .JPG
            Dim sPhoto As String = sJSON.Substring(0, iy - ix)
            Dim iz As Integer = sPhoto.LastIndexOf("""")
            If iz = -1 Then Return slRes
            sPhoto = sPhoto.Substring(iz + 1)
            slRes.Add(sPhoto)

        Loop


    End Function

    Public Shared Function RemoveJSONfield(ByVal sField As String, ByVal sJSON As String) As String
        ' A comma is prepended so a leading field matches ",Name:". When that fails, a "{Name:"
        ' form is tried case-insensitively for a field directly after the opening brace. A field
        ' that is not present returns the text unchanged.
        sJSON = "," & sJSON
        Dim ix As Integer, iy As Integer, iz As Integer
        Dim sSrchName As String = "," & sField & ":"

        ix = sJSON.IndexOf(sSrchName)
        If ix = -1 Then ix = sJSON.ToLower.IndexOf(sSrchName.ToLower)

        If ix = -1 Then
            sSrchName = "{" & sField & ":"
            ix = sJSON.ToLower.IndexOf(sSrchName.ToLower)

        End If

        If ix = -1 Then Return sJSON.Substring(1)


        iz = ix + sSrchName.Length()
        iy = sJSON.IndexOf("""", iz + 1)
        If iy = -1 Then Return ""


        ' Cuts from the match through the value's closing quote, keeps the comma that followed,
        ' then strips leading commas, so {A:"1",B:"2"}, without B becomes {A:"1"},. A missing
        ' closing quote returns "".
        Dim sRes As String = sJSON.Substring(0, ix) & sJSON.Substring(iy + 1)

        Return sRes.TrimStart(",")
    End Function
    Public Shared Function ReplaceJSONfield(ByVal sField As String, ByVal sNewVal As String, ByVal sJSON As String) As String
        ' Same behaviour as UpdateJSONField, including moving the field to the end and returning
        ' "" for an empty name.
        Return UpdateJSONField(sField, sNewVal, sJSON)
    End Function
    Public Shared Function GetJobHeaderLine(ByVal sJFL As String) As String
        ' The header is the first line of the job file. A missing file gives "", and an empty file
        ' gives Nothing, because ReadLine returns Nothing at end of file.
        If System.IO.File.Exists(sJFL) = False Then Return ""
        Dim sLine As String
        Dim objReader As New System.IO.StreamReader(sJFL)
        sLine = objReader.ReadLine()
        objReader.Close()
        Return sLine
    End Function
    Public Shared Function GetCurrentJobHeaderEntry(ByVal sField As String) As String
        ' get the job header file
        Dim sJFL As String = GetConfigSetting("CURRENTJOB")

        ' The CURRENTJOB config setting holds the job file path; if it is empty or names a missing
        ' file, every lookup returns "".
        Dim sHeadLine As String = GetJobHeaderLine(sJFL)

        Return ExtractJSONfield(sField, sHeadLine)



    End Function
    Public Shared Function GetMyMasterConsoleRootFolder(ByVal sCompany As String)
        ' An empty company means the local data folder; any other company gets a fixed folder
        ' under the master console data root, named with the company and a " DaldaRix" suffix that
        ' ExtractMasterCompanyName reverses.
        If sCompany = "" Then Return GetMyDaldarixFolder()
        Return "C:\daldarix\MasterConsoleData\" & sCompany & " DaldaRix"

    End Function
    Public Shared Function ExtractMasterCompanyName(ByVal sJFL As String)
        ' Inverse of GetMyMasterConsoleRootFolder. Only paths containing masterconsoledata, in any
        ' case, are considered; the fourth backslash segment is taken as the company folder and
        ' its first space-separated word as the company. For C:\daldarix\MasterConsoleData\ABC
        ' DaldaRix\Job.JFL, segment 3 is "ABC DaldaRix" and the result is "ABC"; a company name
        ' containing a space is cut at the space.
        If sJFL.ToLower.Contains("masterconsoledata") = False Then Return ""
        Dim sDir As String = getCSVField(3, sJFL, "\")
        Dim sCompany As String = getCSVField(0, sDir, " ")
        Return sCompany
    End Function
    Public Shared Function GetConfigSettingMasterConsole(ByVal sCompany As String, ByVal sSetting As String) As String
        ' Reads a company's own K-Config.TXT from its master console folder instead of the local
        ' config; with an empty company this is the local config.
        Dim sConfigFile As String = GetMyMasterConsoleRootFolder(sCompany) & "\K-Config.TXT"
        Dim sRes As String = GetSetting(sSetting, sConfigFile)
        Return sRes
    End Function
    Public Shared Function GetMyDocsFolder() As String
        Try
            ' Returns "" if the personal folder cannot be resolved, and paths built on it then
            ' become root-relative, such as "\Daldarix".
            Dim di As New System.IO.DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.Personal))
            Return di.FullName
        Catch
            Return ""
        End Try

    End Function


    Public Shared Function GetMyJobDataFolder() As String
        Dim sStorage As String = GetConfigSetting("STORAGE")

        ' STORAGE set to Internal or left empty keeps job data under the local folder. Any other
        ' value is used as a root-level folder name, as with a storage card on a device, giving
        ' \<value>\DaldaRix\MobileData.
        If sStorage = "Internal" Or sStorage = "" Then Return GetMyDaldarixFolder() & "\MobileData"

        Return "\" & sStorage & "\DaldaRix\MobileData"
    End Function

    Public Shared Function GetMyDesktopQueriesFile() As String
        Dim sQFile As String = velsaRia.pelritoUtils.GetMyDaldarixFolder & "\K-Queries.TXT"
        Dim iLength As Integer = GetFileLength(sQFile)

        ' A local K-Queries.TXT of 1 to 9 bytes is treated as too short to hold queries, and the
        ' copy in the desktop data folder is used when it exists. A missing local file gives
        ' length -1, so the local path is still returned.
        If iLength > 0 And iLength < 10 Then
            Dim sQFile1 As String = velsaRia.pelritoUtils.GetMyDaldarixDesktopDataFolder & "\K-Queries.TXT"
            If System.IO.File.Exists(sQFile1) Then sQFile = sQFile1
        End If
        Return sQFile
    End Function

    Public Shared Function GetMyMappingMobileFolder() As String
        '--- First try OS Data folder in the home of "My Documents"

        Dim sFolder As String = GetMyDocsFolder() & "\OS DATA"
        ' An "OS DATA" folder under the documents folder wins. Otherwise the ALTERNATIVEFOLDER
        ' setting from K-Overlay.txt is returned without checking that it exists, or "" when it is
        ' not set.
        If IO.Directory.Exists(sFolder) Then Return sFolder

        '--- Otherwise use K-Overlay.TXT "AlternativeFolder" settings
        Return GetSetting("ALTERNATIVEFOLDER", GetMyDaldarixFolder() & "\K-Overlay.txt")

    End Function
    Public Shared Function GetMyMappingDeskTopFolder() As String
        '--- First try "DaldaRix\OS Data" in "My Documents"

        Dim sFolder As String = GetMyDaldarixFolder() & "\OS Data"
        ' Tries the local OS Data folder, then ALTERNATIVEFOLDER only if that folder exists. As a
        ' last resort it returns the local OS Data path even though it was just found missing, so
        ' callers always get a non-empty path that may still need creating.
        If IO.Directory.Exists(sFolder) Then Return sFolder

        '--- try different alternative if it exists
        sFolder = GetSetting("ALTERNATIVEFOLDER", GetMyDaldarixFolder() & "\K-Overlay.txt")
        If IO.Directory.Exists(sFolder) Then Return sFolder

        Return GetMyDaldarixFolder() & "\OS Data"
    End Function
    Public Shared Function FormatedJobName(ByVal sJob As String) As String
        '-- assumes NO extension and removes extension code "~xx"
        Dim sName As String = System.IO.Path.GetFileNameWithoutExtension(sJob)
        '--- Remove any extensions
        Dim i As Integer = sName.LastIndexOf("~")
        ' Drops the folder and extension, then everything from the last tilde; a tilde at position
        ' 0 is kept. For C:\Jobs\Road~02.JFL the result is "Road".
        If i > 0 Then
            sName = sName.Substring(0, i)
        End If
        Return sName
    End Function

    Public Shared Function GetMyDaldarixFolder() As String

        ' On a PC, Redirect.txt beside the application is used if it names an existing folder.
        ' Without that file, when the application path contains Microsoft.NET, a fixed
        ' web-installation redirect file is tried instead. On a device, a marker file at the root
        ' selects the storage card folder. Every other case, including a redirect naming a missing
        ' folder, uses the Daldarix folder in documents, and nearly every path and setting helper
        ' repeats these checks on each call.
        If isPC() Then
            '--- REDIRECT USED BY DEVELOPERS ONLY
            Dim sRedirectFile As String = getAppPath() & "\Redirect.txt"
            If IO.File.Exists(sRedirectFile) Then
                Dim sFolder As String = velsaRia.pelritoUtils.ReadCompleteFile(sRedirectFile)
                ' Only newlines are removed, so spaces or other whitespace in the redirect file
                ' stay part of the folder name and make the Directory.Exists check fail.
                sFolder = sFolder.Replace(Environment.NewLine, "")
                If IO.Directory.Exists(sFolder) Then Return sFolder
            Else
                '--- check for server installation using WebData

                If getAppPath.Contains("Microsoft.NET") Then
                    sRedirectFile = "C:\daldarix\Docs\WebData\Redirect.txt"
                    If IO.File.Exists(sRedirectFile) Then
                        Dim sFolder As String = velsaRia.pelritoUtils.ReadCompleteFile(sRedirectFile)
                        sFolder = sFolder.Replace(Environment.NewLine, "")
                        If IO.Directory.Exists(sFolder) Then Return sFolder
                    End If

                End If
            End If

        Else
            '----- Compact Framework version

            If IO.File.Exists("\RunFromSD.mrk") Then
                Return "\Storage Card\My Documents\DaldaRix"
            End If
        End If

        Return GetMyDocsFolder() & "\Daldarix"

    End Function
    Public Shared Function GetMyDaldarixDesktopDataFolder() As String
        ' A non-empty DESKTOPDATAFOLDER setting overrides the default DesktopData folder under the
        ' local data folder; the image library and post-processing folders below are built on this
        ' result.
        Dim sRes As String = velsaRia.pelritoUtils.GetConfigSetting("DESKTOPDATAFOLDER")

        If sRes <> "" Then Return sRes
        Return velsaRia.pelritoUtils.GetMyDaldarixFolder() & "\DesktopData"

    End Function

    Public Shared Function GetMyDaldarixDesktopImageLibraryFolder() As String
        ' DESKTOPIMAGEFOLDER overrides the library folder independently of the desktop data
        ' override.
        Dim sRes As String = velsaRia.pelritoUtils.GetConfigSetting("DESKTOPIMAGEFOLDER")

        If sRes <> "" Then Return sRes
        Return GetMyDaldarixDesktopDataFolder() & "\ImageLibrary"

    End Function
    Public Shared Function GetMyDaldarixDesktopPostProFolder() As String
        Return velsaRia.pelritoUtils.GetMyDaldarixDesktopDataFolder() & "\PostProLibrary"

    End Function
    Public Shared Function GetMyDaldarixFormsFolder() As String
        ' Only a PC honours DESKTOPFORMSFOLDER; devices always use the Forms folder under the
        ' local data folder.
        If isPC() Then
            Dim sRes As String = velsaRia.pelritoUtils.GetConfigSetting("DESKTOPFORMSFOLDER")
            If sRes <> "" Then Return sRes
        End If

        Return velsaRia.pelritoUtils.GetMyDaldarixFolder() & "\Forms"

    End Function
    Public Shared Function GetJobPath(ByVal sJOBname As String) As String
        ' Each job has its own folder named after it, holding <name>.JFL; for job Road1 this is
        ' <job data folder>\Road1\Road1.JFL.
        Return GetMyJobDataFolder() & "\" & sJOBname & "\" & sJOBname & ".JFL"
    End Function

    Public Shared Function GetTempFolder() As String
        ' Devices use a root-level \temp folder and a PC uses temp under the local data folder.
        ' Log, error and config backup files are written here, and this method does not create the
        ' folder.
        If isPC() Then
            Return GetMyDaldarixFolder() & "\temp"
        End If
        Return "\temp"
    End Function
    Public Shared Function GetFormFilePath(ByVal sFormName As String) As String
        ' Form definitions are .JSN files named after the form, stored in the forms folder
        ' resolved above.
        Return GetMyDaldarixFormsFolder() & "\" & sFormName & ".JSN"

    End Function

    '--- Generic Functions that can be used for entering setting
    '-- form any File

    '--- As Booleans are stored in a human readable form this prevents providing a generic get TRUE/FALSE function

    Public Shared Sub SetSetting(ByVal strSetting As String,
                        ByVal strSetTo As String, ByVal strSettingFile As String)


        Dim strFileP, strLine As String
        strFileP = ""
        ' Each setting is stored as Name:"value", so a value containing a double quote would end
        ' early when read back; SetConfigSettingSafe replaces quotes for that reason.
        strLine = strSetting & ":""" & strSetTo & ""","

        If System.IO.File.Exists(strSettingFile) Then
            Dim objReader As New System.IO.StreamReader(strSettingFile)

            ' Newlines are removed before parsing. If the stored value already equals the new one
            ' the method returns without writing; otherwise the old pair is removed and the new
            ' pair is appended at the end.
            strFileP = objReader.ReadToEnd().Replace(Environment.NewLine, "")
            objReader.Close()
            '------ Check if setting already exists and has the same value
            Dim sOldVal As String = ExtractJSONfield(strSetting, strFileP)
            If sOldVal = strSetTo Then Exit Sub
            strFileP = RemoveJSONfield(strSetting, strFileP)
        End If
        strFileP += strLine

        Dim objStreamWriter As New System.IO.StreamWriter(strSettingFile, False)
        ' The file is rewritten whole, with a newline after every quote-comma, so it holds one
        ' Name:"value", pair per line. Writing to a missing folder throws, as there is no error
        ' handling here.
        objStreamWriter.Write(strFileP.Replace(""",", """," & Environment.NewLine))
        objStreamWriter.Close()


    End Sub


    '--- Get Setting 
    Public Shared Function GetSetting(ByVal strSetting As String, ByVal strSettingFile As String, Optional ByRef ln As Integer = -1) As String


        ' A missing file gives "". Otherwise the whole file is read afresh and searched with
        ' ExtractJSONfield, which removes the newlines SetSetting wrote; a missing key and an
        ' empty value both give "".
        If Not System.IO.File.Exists(strSettingFile) Then
            Return ""
        End If

        Dim objReader As New System.IO.StreamReader(strSettingFile)

        Dim sJSON As String = objReader.ReadToEnd()
        objReader.Close()
        Return ExtractJSONfield(strSetting, sJSON)


    End Function

    '--- Get & Set functions for Setting with Common File Names

    Public Shared Function GetConfigSetting(ByVal sSetting As String) As String

        ' K-Config.txt in the local data folder is reread on every call with no caching, so a
        ' value written by SetConfigSetting is seen immediately.
        Dim sConfigFile As String = GetMyDaldarixFolder() & "\K-Config.txt"
        Return GetSetting(sSetting, sConfigFile)

    End Function
    Public Shared Function GetConfigSettingSafe(ByVal sSetting As String) As String

        Dim sVal As String = GetConfigSetting(sSetting)
        ' Undoes SetConfigSettingSafe by turning two single quotes into a double quote, so a
        ' stored 6'' pipe reads back as 6" pipe. A value that really did contain two single quotes
        ' is changed as well.
        Return sVal.Replace("''", """")

    End Function

    Public Shared Sub SetConfigSettingSafe(ByVal sSetting As String, ByVal sValue As String)
        ' A double quote would end the stored value early, so each one is written as two single
        ' quotes.
        sValue = sValue.Replace("""", "''")
        SetConfigSetting(sSetting, sValue)
    End Sub
    Public Shared Sub SetConfigSetting(ByVal sSetting As String, ByVal sValue As String)
        Dim sConfigFile As String = GetMyDaldarixFolder() & "\K-Config.txt"
        ' Both branches write the setting the same way; only a device also copies the file to the
        ' temp folder when it grows past the size check below.
        If isPC() Then
            SetSetting(sSetting, sValue, sConfigFile)
        Else
            SetSetting(sSetting, sValue, sConfigFile)
            If GetFileLength(sConfigFile) > 370 Then
                '--- Config File is Over 370 Bytes so likely corrupt (it should generally be no more than 360 bytes)
                '--- Make a backup
                Dim sCopy As String = GetTempFolder() & "\K-ConfigBackup.txt"

                velsaRia.pelritoUtils.CopyFile(sConfigFile, sCopy)


            End If
        End If


    End Sub

    Public Shared Function GetFileCount(ByVal sFolder As String, ByVal sWild As String) As Integer

        Try
            ' Counts matching files in this folder only, not in subfolders; a missing folder or a
            ' bad pattern gives 0.
            Dim sFiles() As String = System.IO.Directory.GetFiles(sFolder, sWild)
            Return sFiles.Length
        Catch ex As Exception
            Return 0
        End Try


    End Function
    Public Shared Function GetFileLength(ByVal sFile As String) As Long
        ' -1 marks a missing file, so callers can tell it from an empty file of length 0.
        If IO.File.Exists(sFile) = False Then Return -1
        Dim fi As New IO.FileInfo(sFile)

        Return fi.Length
    End Function


    Public Shared Function MoveFile(ByVal sFile As String, ByVal sMoveToFolder As String) As String

        ' Creates the target folder, deletes any file of the same name there and moves the file.
        ' The result is the new path, or "" when the source is missing or a post-step existence
        ' check fails; exceptions from Delete or Move are not caught here.
        If System.IO.File.Exists(sFile) = False Then Return ""

        System.IO.Directory.CreateDirectory(sMoveToFolder)

        Dim sTarget As String = sMoveToFolder & "\" & System.IO.Path.GetFileName(sFile)
        If System.IO.File.Exists(sTarget) Then
            System.IO.File.Delete(sTarget)
            If System.IO.File.Exists(sTarget) Then Return ""
        End If
        System.IO.File.Move(sFile, sTarget)
        If System.IO.File.Exists(sTarget) = False Then Return ""

        Return sTarget


    End Function
    '-----------------------------------
    ' Move All Files To New Folder
    '-----------------------------------
    Public Shared Function MoveFiles(ByVal sFolder As String, ByVal sWild As String, ByVal sMoveToFolder As String) As Boolean

        Try
            ' Each matching file goes through MoveFile. A "" result for one file neither stops the
            ' loop nor changes the return value, while an exception stops the loop with False and
            ' leaves files already moved in their new place.
            Dim sFiles() As String = System.IO.Directory.GetFiles(sFolder, sWild)

            Dim sFile As String


            For Each sFile In sFiles
                MoveFile(sFile, sMoveToFolder)

            Next sFile

        Catch
            Return False
        End Try
        Return True


    End Function


    '-----------------------------------
    ' Copy All Files To New Folder
    '-----------------------------------
    Public Shared Function FileCopyAll(ByVal sSourceFolder As String, ByVal sWild As String, ByVal sTargetFolder As String) As Integer


        Try
            ' Creates the target folder and copies every match, overwriting existing copies; an
            ' exception stops the copy with 0 and leaves earlier copies in place.
            System.IO.Directory.CreateDirectory(sTargetFolder)

            Dim sFiles() As String = System.IO.Directory.GetFiles(sSourceFolder, sWild)
            Dim sFile As String, sCopy As String


            For Each sFile In sFiles
                sCopy = sTargetFolder & "\" & System.IO.Path.GetFileName(sFile)
                System.IO.File.Copy(sFile, sCopy, True)

            Next sFile

        Catch
            Return 0
        End Try
        Return True
    End Function
    Public Shared Function isOdd(ByVal inumber As Integer) As Boolean

        Dim z As Double
        ' Floors the half and doubles it, so only even numbers come back unchanged: 7 gives 6 and
        ' is odd, -3 gives -4 and is odd, and 0 gives 0 and is even.
        z = Math.Floor(inumber / 2) * 2
        If z = inumber Then
            Return False
        Else
            Return True
        End If
    End Function
    '-----------------------
    '     Date Format - used for displaying dates is a user-readable form
    '     when stored they are converted to numeric strings
    '-----------------------

    Public Shared Function StandardDate(ByVal d As DateTime, ByVal bWithTime As Boolean) As String
        ' Day-first with a four-digit year and 24-hour time. In a .NET custom format, / and : are
        ' replaced by the current culture's date and time separators.
        StandardDate = d.ToString("dd/MM/yyyy")
        If bWithTime Then StandardDate = StandardDate & " " & d.ToString("HH:mm:ss")
    End Function

    Public Shared Function NiceTimeDecsription(ByVal ts As TimeSpan) As String
        ' Each unit is floored and used up to twice the next unit: 90 seconds gives "90 secs", 150
        ' minutes gives "2 hours", and 50 hours gives "2 days".
        If ts.TotalMinutes < 2 Then Return Math.Floor(ts.TotalSeconds) & " secs"
        If ts.TotalMinutes < 120 Then Return Math.Floor(ts.TotalMinutes) & " mins"
        If ts.TotalHours < 48 Then Return Math.Floor(ts.TotalHours) & " hours"
        Return Math.Floor(ts.TotalDays) & " days"

    End Function
    Public Shared Function ShortReadableDate(ByVal d As DateTime) As String

        ' Two-digit day and the month abbreviation from the current culture, then the year minus
        ' 2000 padded to two digits. Years before 2000 come out negative and years from 2100 on
        ' give three digits. ShowError uses this text as its daily error-file name.
        ShortReadableDate = d.ToString("ddMMM") & (d.Year - 2000).ToString("00")
    End Function
    Public Shared Function ShortReadableTimeAndDate(ByVal d As DateTime) As String

        ' Same compact form prefixed with the 24-hour time as HHmm, with no separator between the
        ' time and the day.
        ShortReadableTimeAndDate = d.ToString("HHmm") & d.ToString("ddMMM") & (d.Year - 2000).ToString("00")
    End Function
    Public Shared Function LongReadableDate(ByVal d As DateTime) As String

        ' Produces exactly the same text as ShortReadableDate.
        LongReadableDate = d.ToString("ddMMM") & (d.Year - 2000).ToString("00")
    End Function
    Public Shared Function LongReadableDateAndTime(ByVal d As DateTime) As String

        ' Uses dashes and a full year, with the month abbreviated in the current culture.
        LongReadableDateAndTime = d.ToString("dd-MMM-yyyy HH:mm:ss")
    End Function

    Public Shared Function VeryReadableTimeAndDate(ByVal d As DateTime) As String

        ' Only the abbreviated weekday and the date are produced; no time is included.
        VeryReadableTimeAndDate = d.ToString("ddd dd-MMM-yyyy")
    End Function


    Public Shared Function SQLDate(ByVal d As DateTime, ByVal bWithTime As Boolean) As String
        ' Year-first order with dashes, with a 24-hour time appended when requested.
        SQLDate = d.ToString("yyyy-MM-dd")
        If bWithTime Then SQLDate = SQLDate & " " & d.ToString("HH:mm:ss")
    End Function

    Public Shared Function StandardURLDate(ByVal d As DateTime) As String

        ' Month-first, unlike StandardDate; the / is still replaced by the current culture's date
        ' separator.
        StandardURLDate = d.ToString("MM/dd/yyyy HH:mm:ss")
    End Function


    '------
    ' FIXES due to Compact Framework Errors
    '------
    '---- Use this to FIX FONT SIZE BUG

    Public Shared Function FixedFontSize(ByVal emSize As Single) As Single
        ' Desktop sizes are doubled and device sizes kept, so callers pass the size intended for
        ' the device.
        If isPC() Then Return emSize * 2
        Return emSize
    End Function
 
    '---- Get Application Version 
    Public Shared Function GetAppVer() As String

        ' Gives Major.Minor.Build of the assembly containing this class; the revision number is
        ' left out.
        GetAppVer = System.Reflection.Assembly.GetExecutingAssembly().GetName.Version.Major & "." & _
                 System.Reflection.Assembly.GetExecutingAssembly().GetName.Version.Minor & "." & _
                 System.Reflection.Assembly.GetExecutingAssembly().GetName.Version.Build
    End Function

    Public Shared Function MkUnique(ByVal sFile As String) As String
        Dim sRes As String = sFile
        ' A name not yet in use is returned as is. Otherwise any "(..." suffix is stripped, unless
        ' the name starts with the bracket, and numbers from 1 are tried. With Photo.jpg and
        ' Photo(1).jpg present the result is Photo(2).jpg, and Photo(3).jpg as input also starts
        ' the search at Photo(1).jpg.
        If IO.File.Exists(sRes) = False Then Return sRes


        Dim sName, sPath, sExt As String, ix, ix2 As Integer
        sPath = System.IO.Path.GetDirectoryName(sFile)
        sName = System.IO.Path.GetFileNameWithoutExtension(sFile)
        sExt = System.IO.Path.GetExtension(sFile)

        ix2 = sName.LastIndexOf("(")
        If ix2 > 0 Then
            sName = sName.Substring(0, ix2)
        End If

        ix = 0
        Do While IO.File.Exists(sRes)
            ix = ix + 1
            sRes = sPath & "\" & sName & "(" & ix & ")" & sExt
        Loop

        Return sRes
    End Function
    Public Shared Function GetAppName() As String
        Dim Entry = System.Reflection.Assembly.GetExecutingAssembly()
        ' Takes the name of the folder holding the assembly rather than the assembly file, because
        ' GetFileNameWithoutExtension is applied to the directory path. A folder name starting
        ' with lower-case "k-" is reported as K-Mobile.
        Dim Applicationname As String = Entry.GetModules()(0).FullyQualifiedName
        Applicationname = System.IO.Path.GetDirectoryName(Applicationname)
        Applicationname = System.IO.Path.GetFileNameWithoutExtension(Applicationname)
        If (Applicationname.StartsWith("k-")) Then Applicationname = "K-Mobile"

        Return Applicationname
    End Function
    Public Shared Function GetLastUnique(ByVal sFile As String) As String
        Dim sRes As String = ""
        ' Returns "" when the base file is missing. Otherwise it walks Name(1), Name(2) and so on,
        ' returning the last existing one before the first gap, or the given file if Name(1) is
        ' missing; with Photo.jpg, Photo(1).jpg and Photo(3).jpg present the result is
        ' Photo(1).jpg.
        If IO.File.Exists(sFile) = False Then Return sRes

        sRes = sFile

        Dim sName, sPath, sExt As String, ix, ix2 As Integer
        sPath = System.IO.Path.GetDirectoryName(sFile)
        sName = System.IO.Path.GetFileNameWithoutExtension(sFile)
        sExt = System.IO.Path.GetExtension(sFile)

        ix2 = sName.LastIndexOf("(")
        If ix2 > 0 Then
            sName = sName.Substring(0, ix2)
        End If

        ix = 1
        Dim sFileCheck As String
        Do
            sFileCheck = sPath & "\" & sName & "(" & ix & ")" & sExt
            If IO.File.Exists(sFileCheck) = False Then Exit Do
            sRes = sFileCheck
            ix = ix + 1

        Loop


        Return sRes
    End Function
    Public Shared Function MkTimeStampedUnique(ByVal sFile As String)
        Dim sPath As String, sExt As String, sName As String

        sPath = System.IO.Path.GetDirectoryName(sFile)
        sName = System.IO.Path.GetFileNameWithoutExtension(sFile)
        sExt = System.IO.Path.GetExtension(sFile)

      
        ' Adds the current day, month, hour, minute and second in brackets without checking for an
        ' existing file, so two calls within the same second give the same name.
        Dim sRes As String = sPath & "\" & sName & "(" & Date.Now().ToString("ddMMMHHmmss") & ")" & sExt
        Return sRes


    End Function

    Public Shared Function GetJobStatus(ByVal sJob As String) As String

        ' Marker files beside the job decide the status; .FIN is checked first, so a job with both
        ' markers counts as Finished.
        If IO.File.Exists(IO.Path.ChangeExtension(sJob, ".FIN")) Then Return "Finished"
        If IO.File.Exists(IO.Path.ChangeExtension(sJob, ".STS")) Then Return "Ongoing"

        Return "New"

    End Function
    Public Shared Function GeneratePIN(ByVal sCompany As String, ByVal sUser As String) As String

        Dim iPINStart As Long = 1010

        ' The lower-cased text "k-" plus user plus company is summed as character codes weighted
        ' 2, 3, 4, 5, 6 repeating, starting from 1010, and 1357 is then subtracted until the value
        ' is at most 9999. For user "a" and company "b", k, -, a, b give 107×2 + 45×3 + 97×4 +
        ' 98×5 = 1227, so the PIN is 2237. Convert.ToByte throws for a character code above 255,
        ' and nothing here catches it.
        Dim sLocked As String = "K-" & sUser & sCompany
        sLocked = sLocked.ToLower
        Dim sChar As Char
        Dim iChar As Int32
        Dim iMult As Integer

        For i As Integer = 0 To sLocked.Length - 1

            iMult = (i Mod 5) + 2
            sChar = CChar(sLocked.Substring(i, 1))
            iChar = System.Convert.ToByte(sChar)

            iPINStart = iPINStart + iMult * System.Convert.ToByte(sChar)

        Next

        Do While iPINStart > 9999
            iPINStart = iPINStart - 1357
        Loop


        Return iPINStart.ToString("0000")
    End Function

    Public Shared Function DeleteFile(ByVal sTarget As String) As Boolean
        ' Success means the file is gone afterwards: a file that never existed counts as deleted,
        ' and a failed delete is detected by the existence check rather than by the exception.
        If IO.File.Exists(sTarget) = False Then Return True


        Try
            IO.File.Delete(sTarget)
        Catch

        End Try
        If IO.File.Exists(sTarget) Then Return False

        Return True
    End Function
    Public Shared Function CopyFile(ByVal sSource As String, ByVal sTarget As String) As Boolean
        Try
            ' An existing target is removed first through DeleteFile, and the copy only counts as
            ' done if the target exists afterwards; any exception gives False.
            If IO.File.Exists(sSource) = False Then Return False

            '--- Try to copy to the target but delete first if it already exists
            If IO.File.Exists(sTarget) Then
                If DeleteFile(sTarget) = False Then
                    Return False
                End If
            End If

            IO.File.Copy(sSource, sTarget, True)

            If IO.File.Exists(sTarget) = False Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Shared Function RenameFile(ByVal sSource As String, ByVal sTarget As String) As Boolean
        Try
            ' Paths that differ only in case count as done without touching the disk. Otherwise an
            ' existing target is deleted first, because File.Move does not overwrite.
            If sSource.ToUpper = sTarget.ToUpper Then Return True
            If IO.File.Exists(sSource) = False Then Return False

            '--- Try to copy to the target but delete first if it already exists
            If IO.File.Exists(sTarget) Then
                If DeleteFile(sTarget) = False Then
                    Return False
                End If
            End If

            IO.File.Move(sSource, sTarget)

            If IO.File.Exists(sTarget) = False Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function DeleteFiles(ByVal sFolder As String, ByVal sWild As String) As Boolean
        Dim bRes As Boolean = True
        ' A missing folder counts as success. Every matching file is tried even after a failure,
        ' and the result is False if any one of them could not be deleted.
        If IO.Directory.Exists(sFolder) = False Then Return True
        
        Dim sFiles() As String = System.IO.Directory.GetFiles(sFolder, sWild)
        Dim sFile As String

        '-- Try to clear out all files, even if some of them cannot be writen over
        For Each sFile In sFiles
            If DeleteFile(sFile) = False Then bRes = False

        Next sFile

        '--- Return value fouls TRUE if folder and files are empty

        Return bRes

    End Function

    Public Shared Sub WipeKmobileData()
        '--- Managed wipe: removes the k-mobile data this device holds (jobs, forms, maps, cache),
        '--- every folder under the Daldarix folder; the settings files beside them stay
        For Each sFolder As String In IO.Directory.GetDirectories(GetMyDaldarixFolder())
            ' Each subfolder is deleted recursively; an exception on one folder stops the loop and
            ' propagates, leaving the later folders in place.
            IO.Directory.Delete(sFolder, True)
        Next
    End Sub

    Public Shared Function GenerateStartingFOID() As Long
        ' Uses the current clock in 100-nanosecond ticks, so values grow with time, but two calls
        ' within the same clock tick can return the same number.
        Dim lTicks As Long = System.DateTime.Now.Ticks
        Return lTicks
    End Function
    Public Shared Sub logtofile(ByVal sLine As String)

        ' Each line is prefixed with StandardDate's date and time. The result of AppendToFile is
        ' ignored, so logging never raises and a missing temp folder silently drops the line.
        Dim sLogFile As String = GetTempFolder() & "\K-Log.txt"

        AppendToFile(sLogFile, StandardDate(DateTime.Now, True) & " : " & sLine)

    End Sub
    Public Shared Function GetFileCheckSum(ByVal sFile As String) As Long


        Dim lStat As Long
        Try
            Dim ByteData As Byte
            ' Adds every byte as an unsigned value: a file holding bytes 1, 2 and 250 gives 253,
            ' and an empty file gives 0. End of file is detected by the exception ReadByte throws,
            ' and a file that cannot be opened gives -1.
            Dim FileReader As New IO.BinaryReader(System.IO.File.Open(sFile, IO.FileMode.Open, IO.FileAccess.Read))
            Dim lChk As Long = 0
            Do
                Try
                    ByteData = FileReader.ReadByte()
                    lChk += ByteData
                Catch
                    '--- perhaps end of file
                    Exit Do
                End Try

            Loop

            FileReader.Close()

            lStat = lChk
        Catch ex As Exception
            lStat = -1
        End Try


        Return lStat

    End Function


    Public Shared Function GetStringCheckSum(ByVal s As String) As Integer
        '--- Subtracts 20 from each character to reduce the value
        Dim iSum As Integer = 0
        Try
            ' ASCII encoding turns each non-ASCII character into a question mark (63) before
            ' summing, so different accented texts can share a checksum. "AB" gives
            ' (65-20)+(66-20) = 91; an empty string gives 0, and Nothing gives -1 through the
            ' caught exception.
            Dim byteSource As Byte() = System.Text.Encoding.ASCII.GetBytes(s)
            Dim i As Integer
            For i = 0 To byteSource.Length - 1
                iSum = iSum + (byteSource(i) - 20)
            Next i
        Catch ex As Exception
            Return -1
        End Try
       
        Return iSum



    End Function

    Public Shared Function ReplaceExtendedChars(ByVal sText As String)
        Dim sNewTxt As String = sText
        ' Fractions gain a leading space, so "2½" becomes "2 1/2", and the listed accented letters
        ' and the degree sign become plain text; every other character is left as it is.
        sNewTxt = sNewTxt.Replace("½", " 1/2")
        sNewTxt = sNewTxt.Replace("¼", " 1/4")
        sNewTxt = sNewTxt.Replace("¾", " 3/4")
        sNewTxt = sNewTxt.Replace("É", "E")
        sNewTxt = sNewTxt.Replace("é", "e")
        sNewTxt = sNewTxt.Replace("á", "a")
        sNewTxt = sNewTxt.Replace("ó", "o")
        sNewTxt = sNewTxt.Replace("°", "deg")
        sNewTxt = sNewTxt.Replace("–", "-")  'this is not a hyphen
        sNewTxt = sNewTxt.Replace("�", "$")  'sterling

        Return sNewTxt
    End Function

    Public Shared Sub ShowError(ByVal sMsg As String)
        ' Errors are appended to one .Err file per day in the temp folder, named by
        ' ShortReadableDate, with each entry framed by a timestamp line and a dashed separator. On
        ' a PC the file is then opened in Notepad without waiting; the existence check is skipped
        ' so the program name resolves through the system path.
        Dim sErrTitle As String = GetTempFolder() & "\" & ShortReadableDate(Date.Now) & ".Err"

        Dim sErrLine = "Error at " & StandardDate(Date.Now, True) & Environment.NewLine
        sErrLine += sMsg & Environment.NewLine & "---------------------------------"

        AppendToFile(sErrTitle, sErrLine)
        If velsaRia.pelritoUtils.isPC Then StartNewApp("notepad", sErrTitle, False, False, False)

    End Sub

    Public Shared Function EncryptJFL(ByVal sFile As String) As Boolean
        Try

            Dim sText As String = velsaRia.pelritoUtils.ReadCompleteFile(sFile)
            ' Only text that starts with "{" is encrypted, so a file that is already encrypted, or
            ' missing and read as "", is left alone and reports False. The text is read in full
            ' before FileMode.Create truncates the same file, which is why this order matters.
            If sText.StartsWith("{") = False Then Return False


            Dim bKey() As Byte = System.Text.Encoding.ASCII.GetBytes("PLACEHOLDER_KEY!")

            Dim alg As System.Security.Cryptography.SymmetricAlgorithm
            alg = New System.Security.Cryptography.RijndaelManaged
            alg.Key = bKey
            ' The same byte array serves as both key and IV, and DecryptJFL builds them the same
            ' way; changing either method alone makes existing files unreadable.
            alg.IV = bKey

            Dim NC As System.Security.Cryptography.ICryptoTransform = alg.CreateEncryptor()

            Dim fs2 As New IO.FileStream(sFile, System.IO.FileMode.Create)
            Dim cs2 As New System.Security.Cryptography.CryptoStream(fs2, NC, System.Security.Cryptography.CryptoStreamMode.Write)

            Dim sw As IO.TextWriter = New IO.StreamWriter(cs2)
            sw.Write(sText)
            ' Closing the writer also closes the CryptoStream and the file stream, which flushes
            ' the final padded block into the file.
            sw.Close()

        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    Public Shared Function DecryptJFL(ByVal sFile As String) As Boolean

        Dim fs As IO.Stream = Nothing
        Try
            Dim bKey() As Byte = System.Text.Encoding.ASCII.GetBytes("PLACEHOLDER_KEY!")
            Dim alg As System.Security.Cryptography.SymmetricAlgorithm
            alg = New System.Security.Cryptography.RijndaelManaged
            alg.Key = bKey
            alg.IV = bKey

            Dim NC As System.Security.Cryptography.ICryptoTransform = alg.CreateDecryptor()
            fs = New IO.FileStream(sFile, System.IO.FileMode.Open)


            Dim cs As New System.Security.Cryptography.CryptoStream(fs, NC, System.Security.Cryptography.CryptoStreamMode.Read)

            Dim sr As IO.TextReader = New IO.StreamReader(cs)

            ' The whole plaintext is read and all three streams are closed before
            ' WriteCompleteFile reopens the same path for writing.
            Dim s As String = sr.ReadToEnd()

            sr.Close()
            cs.Close()
            fs.Close()

            '--- Check looks like JSON file and overrwite the current file
            If s.StartsWith("{") = False Then Return False
            ' Reached only when the plaintext starts with "{"; otherwise the check above returns
            ' False and leaves the file as it was. Decryption errors such as bad padding go to the
            ' handler with the same result.
            velsaRia.pelritoUtils.WriteCompleteFile(sFile, s)
        Catch ex As Exception
            ' Closes the file handle if it was opened, so a failed decryption does not leave the
            ' job file locked.
            If fs Is Nothing = False Then
                fs.Close()
            End If
            Return False
        End Try

        Return True
    End Function
    Public Shared Function GetBatteryStrength() As Integer
        ' Returns the BatteryLifePercent byte from the native call for this platform, or 0 when
        ' the call fails. The byte is passed through unchecked, so whatever value the system
        ' reports reaches the caller as is.
        If velsaRia.pelritoUtils.isPC Then
            Dim powerStatus As SYSTEM_POWER_STATUS

            '----- needs    UI permission   <IsolatedStorageFilePermission(SecurityAction.Permission)> _  to remvoe problesm with demand
            If (GetSystemPowerStatus(powerStatus) = True) Then
                Return powerStatus.BatteryLifePercent
            End If
        Else
            Dim powerStatusEx As New SYSTEM_POWER_STATUS_EX
            If (GetSystemPowerStatusEx(powerStatusEx, True) = True) Then

                Return powerStatusEx.BatteryLifePercent


            End If
        End If

        Return 0

    End Function
    Public Shared Function FixTypeDesc(ByVal iFixType As Integer) As String
        ' Maps the numeric fix type to a short label; any other code, including 0, gives "No Fix".
        Select Case iFixType
            Case 1 : Return "Atn"
            Case 2 : Return "Dif"
            Case 3 : Return "Flt"
            Case 4 : Return "Fix"
            Case 101 : Return "TS Fix"
        End Select

        Return "No Fix"

    End Function

    Public Shared Function sqlTextDelim(ByVal sText As String) As String
        ' Wraps text in single quotes for an SQL literal and doubles each embedded quote, so it's
        ' becomes 'it''s'.
        Return "'" & sText.Replace("'", "''") & "'"

    End Function


    Public Shared Sub CreateEmailMessage(ByVal sTo As String, ByVal sTitle As String, ByVal sBody As String)
        Dim sFile As String, sUnique As String
        ' Queues the message as a file in the Cache folder, named by the current ticks, holding
        ' the recipient, title and body on successive lines; the body may itself span several
        ' lines. WriteCompleteFile swallows errors, so a missing Cache folder means no file and no
        ' error.
        sUnique = Date.Now.Ticks.ToString()
        sFile = GetMyDaldarixFolder() & "\Cache\" & sUnique & ".email"
        WriteCompleteFile(sFile, sTo & Environment.NewLine & sTitle & Environment.NewLine & sBody)


    End Sub

    Public Shared Function isELTARELConsole() As Boolean
        ' Only the exact text "1" enables it, and each call rereads the config file.
        If GetConfigSetting("ELTAREL") = "1" Then Return True
        Return False
    End Function
    Public Shared Function isELTARELMobile() As Boolean
        ' Matches "graf" anywhere in the folder name returned by GetAppName, ignoring case.
        If GetAppName().ToLower.Contains("graf") Then Return True
        Return False
    End Function


    '--- JSON methods

    Public Shared Function mkJSONpair(ByVal sField As String, ByVal sValue As String) As String
        ' Builds one Name:"value" pair with an unquoted key and no escaping, so ("A","1") gives
        ' A:"1".
        Return sField & ":""" & sValue & """"
    End Function

    '-------
    ' UNIQUE FOID ( Feature ID ) generation
    '-------

    '----- generates A-Z Rnadom Chacter
    '---- Use module level random in a DO LOOP

    Private Shared randGen As New Random

    Private Shared Function RandCharacter() As String
        Dim rndm, iNum As Integer
        ' Next(0, 26) returns 0 to 25, so adding 65 gives a capital letter A to Z. The shared
        ' generator is created once, so repeated calls in a loop do not restart from the same
        ' seed.
        rndm = randGen.Next(0, 26)

        '--65 = "A" 
        iNum = 65 + rndm
        Return Convert.ToChar(iNum).ToString()


    End Function
    '----- can only exist a dialog on Has Device ever been used; this is set From K-Cnfig
    Private Shared Function GetDeviceHash() As String
        ' Created on first use as four random capital letters and saved as DEVHASH, so the device
        ' keeps the same hash for as long as the config file holds it.
        Dim sHash As String = GetConfigSetting("DEVHASH")

        If sHash = "" Then
            sHash = RandCharacter() & RandCharacter() & RandCharacter() & RandCharacter()
            SetConfigSetting("DEVHASH", sHash)
        End If

        Return sHash

    End Function


    '----- assumes a unique Device ID and point number fed into FOID generator as a String

    Public Shared Function mkFOID(ByVal sDeviceName As String, ByVal sPtNum As String)

        Dim sFOID As String = sDeviceName
        ' The device hash is included unless USEDEVHASH is exactly "False"; with device "PDA1",
        ' hash "QWER" and point "17" the id is PDA1-QWER-17. The hash is fetched, and may be
        ' created and saved, before the USEGUID check, and USEGUID "True" then replaces the whole
        ' id with a new GUID.
        If GetConfigSetting("USEDEVHASH") <> "False" Then
            sFOID = sFOID & "-" & GetDeviceHash()

        End If

        sFOID = sFOID & "-" & sPtNum

        If GetConfigSetting("USEGUID") = "True" Then
            Return Guid.NewGuid.ToString
        End If


        Return sFOID

    End Function
    '---- Get an exended Setting from a Desktop Data Folder External Queries Setting File

    Public Shared Function GetDataSourceExtentedSetting(ByVal sSource As String, ByVal sSetting As String) As String
        ' Each data source has its own K-<source>.TXT in the desktop data folder; a missing file
        ' or key gives "".
        Dim sConfigFile As String = GetMyDaldarixDesktopDataFolder() & "\K-" & sSource & ".TXT"
        If IO.File.Exists(sConfigFile) = False Then Return ""

        Dim sJSON As String = ReadCompleteFile(sConfigFile)
        sJSON = sJSON.Replace(Environment.NewLine, "")

        Return ExtractJSONfield(sSetting, sJSON)

    End Function
    Public Shared Function mkExtendedJobHeader(ByVal sJobName As String, ByVal sDesc As String, ByVal sUser As String,
                                            Optional ByVal sFeatureList As String = "",
                                            Optional ByVal sAuditorList As String = "") As String

        ' Builds the header line stored at the start of a job file, ending with "}," as
        ' UpdateJSONField expects. The optional lists are added only when non-empty, and their
        ' commas become "+" so they do not split the pair list when parsed. The date comes from
        ' StandardDate and the time is HH:mm.
        Dim sRes As String = "{Name:""!JOB"",JobDesc:""!DESC"",User:""!USER"",DateCreated:""!DATE"",TimeCreated:""!TIME"""

        If sFeatureList <> "" Then sRes = sRes & ",FeatureList:""!FEATURES"""
        If sAuditorList <> "" Then sRes = sRes & ",AuditorList:""!AUDITORLIST"""

        sRes = sRes & "},"

        sRes = sRes.Replace("!JOB", sJobName)
        sRes = sRes.Replace("!USER", sUser)
        sRes = sRes.Replace("!DESC", sDesc)
        sRes = sRes.Replace("!DATE", StandardDate(System.DateTime.Now, False))
        sRes = sRes.Replace("!TIME", System.DateTime.Now.ToString("HH:mm"))

        sRes = sRes.Replace("!FEATURES", sFeatureList.Replace(",", "+"))
        sRes = sRes.Replace("!AUDITORLIST", sAuditorList.Replace(",", "+"))


        Return sRes

    End Function

    Public Shared Function GetFolderLevel(ByVal iLevel As Integer, ByVal sFolder As String) As String
        Dim sRes As String = ""


        ' Climbs iLevel parent directories and returns the last name in what remains, so for
        ' C:\Data\Jobs\A.JFL level 1 gives "Jobs" and level 0 gives "A.JFL". Climbing past the
        ' root makes GetDirectoryName return Nothing, and GetFileName then returns Nothing as
        ' well.
        For i As Integer = 1 To iLevel
            sFolder = IO.Path.GetDirectoryName(sFolder)

        Next
        sRes = IO.Path.GetFileName(sFolder)
        Return sRes

    End Function


End Class
