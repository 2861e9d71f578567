Imports System.Net.Sockets
Imports System.IO
Imports System

Public Class Form1

    Shared Sub Main()
        Application.Run(New Form1)
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ' functions
#Region "my functions"
    ''' <summary>
    ''' Returns the first *.SMS file in the suite's temp folder (\temp on the device), or "" when
    ''' there is none; callers treat "" as the end
    ''' of the queue. GetFiles does not guarantee any order.
    ''' </summary>
    Private Function GetNextSMS() As String
        ' return "" 0 - no more sms files
        Dim sDirContents() As String = Directory.GetFiles(velsaRia.pelritoUtils.GetTempFolder(), "*.SMS")
        Dim sSMSFile As String

        If sDirContents.Length = 0 Then
            sSMSFile = ""
        Else
            sSMSFile = sDirContents(0)
        End If


        Return sSMSFile

    End Function

    ''' <summary>
    ''' The file's first line is the phone number and its second line is the message text. Any
    ''' further lines are ignored.
    ''' </summary>
    Private Sub ReadSMSContents(ByVal sSMS As String)
        Dim oFS As StreamReader

        oFS = New StreamReader(sSMS)

        txtPhoneNumber.Text = oFS.ReadLine()
        txtMessage.Text = oFS.ReadLine()

        oFS.Close()

    End Sub

    ''' <summary>
    ''' Any exception from File.Delete is swallowed and reported as False.
    ''' </summary>
    Private Function DeleteFile(ByVal sFile As String) As Boolean
        Try
            File.Delete(sFile)
            Return True
        Catch
            Return False
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Both timers are stopped first so that no tick can start a second send while this one runs.
    ''' An empty queue arms TimerExit instead.
    ''' </summary>
    Private Sub StartSendSeq()

        TimerExit.Enabled = False
        TimerStart.Enabled = False

        Dim sSMSFileName As String
        sSMSFileName = GetNextSMS()  ' ret "" if no more

        If sSMSFileName = "" Then   'timer disabled at start of proc
            ' no more to send
            btnSendNow.Text = "All done"
            TimerExit.Enabled = True
            Return  ' leave immediately
        End If
        ' else read contents 

        ReadSMSContents(sSMSFileName)

        btnSendNow.Text = "Sending..."
        ' start sending and handle result
        Try
            If SMS.SendMessage(txtPhoneNumber.Text, txtMessage.Text) Then ' sends when compact!
                btnSendNow.Text = "Sent OK"
                ' Only a successful send removes the file. A failed or erroring file stays queued
                ' and is tried again on the next TimerStart tick, 3000 ms later. A sent file that
                ' cannot be removed stops the queue, so that it is not sent again.
                If Not DeleteFile(sSMSFileName) Then
                    btnSendNow.Text = "Sent, not removed"
                    Return
                End If

            Else
                btnSendNow.Text = "Send Failed: retry?"

            End If

        Catch
            btnSendNow.Text = "Error"
        End Try
        If TimerExit.Enabled Then Return
        TimerStart.Enabled = True
    End Sub

    Private Sub btnSendNow_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSendNow.Click
        StartSendSeq()
    End Sub

    Private Sub MenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' send automatically after small delay
        TimerStart.Enabled = True
    End Sub

    Private Sub TimerExit_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerExit.Tick
        Me.Close()
    End Sub

    Private Sub TimerStart_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerStart.Tick
        StartSendSeq()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
End Class
