Imports velsaRia
Imports System.IO
''' <summary>
''' Runs once per launch, and state between launches lives only in marker files in the temp folder.
''' </summary>
Module modMain

    Private Function GenerateAlertRequestMessage() As String
        Dim Latitude As Double
        Dim Longitude As Double
        Dim sLastLatLng As String = pelritoUtils.GetConfigSetting("LASTLATLNG")
        Latitude = pelritoUtils.getCSVFieldN(0, sLastLatLng, ",")
        Longitude = pelritoUtils.getCSVFieldN(1, sLastLatLng, ",")

        Dim sRequestMessage As String

        sRequestMessage = "&msgId=999" _
                & "&Company=" + pelritoUtils.GetConfigSetting("COMPANY") _
                & "&Device=" + pelritoUtils.GetConfigSetting("DEVICE") _
                & "&User=" + pelritoUtils.GetConfigSetting("USERNAME") _
                & "&GPSDateTime=" + pelritoUtils.StandardURLDate(Now) _
                & "&Lat=" + Latitude.ToString("0.000000", Globalization.CultureInfo.InvariantCulture) _
                & "&Lng=" + Longitude.ToString("0.000000", Globalization.CultureInfo.InvariantCulture)

        Dim sEmail As String
        sEmail = pelritoUtils.GetConfigSetting("LONEWORKERRECIPIENT")
        ' The recipient is only added when it contains "@".
        If sEmail.Contains("@") Then
            sRequestMessage += "&sEmail=" + sEmail
        End If

        Return sRequestMessage
    End Function


    Private Function CountNumberWithinActivationPeriod(ByVal sLines As List(Of String), ByVal iSecs As Integer)
        Dim iCount As Integer = 0
        For Each sLine As String In sLines
            Dim alertTime As DateTime = pelritoUtils.ToDate(sLine)
            ' Lines come from the key-press record at the end of main. Only presses younger than
            ' iSecs count.
            If Now.Subtract(alertTime).TotalSeconds < iSecs Then
                iCount += 1
            End If
        Next
        Return iCount
    End Function
    Private Sub ActivateAlertRequest(ByVal sAlertMsg As String)

        Dim gForm As New frmSendAlert

        pelritoUtils.PlaySoundFile("Laser.WAV")

        gForm.Show()

        gForm.ShowHelpRequestMessage(sAlertMsg)

        ' Keeps the process in this form until CloseSendDown closes it.
        Application.Run(gForm)

    End Sub
    Private Sub ActivateFallDetect(ByVal sShockFile As String)

        Dim gForm As New frmSendAlert
        ' Deleted first so a later launch does not raise the same fall again.
        pelritoUtils.DeleteFile(sShockFile)

        gForm.Show()
        Dim sFallDetectMessage As String = GenerateAlertRequestMessage()
        gForm.ShowFallDetectMessage(sFallDetectMessage)
        Application.Run(gForm)
    End Sub
    Public Sub main()

        Dim sAlertRequestFile As String
        Dim sAlertCount As String
        Dim sShockFile As String
        Dim sLines As List(Of String)

        sAlertRequestFile = pelritoUtils.GetTempFolder + "\AlertRequest.mrk"
        sShockFile = pelritoUtils.GetTempFolder + "\FallDetect.mrk"
        sAlertCount = pelritoUtils.GetTempFolder + "\alert.cnt"

        ' 1. check for alert key press
        ' Display alert options if 3 or more presses within 1 minute

        ' 2. Check for shock detection file
        ' If shock alert file was found then delete file and display alert options

        'Unique file created for alert request (#1 above)
        If File.Exists(sAlertRequestFile) Then
            ' An unacknowledged alert takes priority over fall and key-press checks, and its saved
            ' message is resent unchanged.
            Dim sAlertRequestMsg As String
            sAlertRequestMsg = pelritoUtils.ReadCompleteFile(sAlertRequestFile)
            'Keep file untill acknowledged...
            ActivateAlertRequest(sAlertRequestMsg)
            Exit Sub
        End If

        Dim sAlertMsg As String

        If File.Exists(sShockFile) Then
            ActivateFallDetect(sShockFile)
            Exit Sub
        End If

        sLines = pelritoUtils.ReadAllLines(sAlertCount)

        If sLines.Count > 0 Then
            Dim iCount As Integer
            'Check if there are 3 or more presses within 1 minutes 
            iCount = CountNumberWithinActivationPeriod(sLines, 60)

            ' All recorded presses are older than the window. Removing the file starts the count
            ' afresh, and this press is then recorded.
            If iCount <= 0 Then
                'Something has gone wrong, this should never happen.
                'There was a least one line in the monitor file so an error in processing occured
                File.Delete(sAlertCount)
            End If
            ' The current press is not recorded yet, so two recent lines plus this one make three.
            ' Example: presses at 0 s and 20 s, then a third at 40 s, give 2 and raise the alert.
            If iCount >= 2 Then

                sAlertMsg = GenerateAlertRequestMessage()
                ' Written before the form opens so a restart resumes the same alert until
                ' CloseSendDown removes it.
                pelritoUtils.WriteCompleteFile(sAlertRequestFile, sAlertMsg)

                ActivateAlertRequest(sAlertMsg)

                Exit Sub
            End If
        End If

        'Fall through
        'Record this key press
        pelritoUtils.PlaySoundFile("GoodGPS.WAV")

        pelritoUtils.AppendToFile(sAlertCount, Now().ToString)


    End Sub
End Module
