Imports System.IO
Imports System.Text
Imports Rebex.Net
''' <summary>
''' Wraps one Rebex Ftp client made in the constructor and shared by every method; Configure or
''' ReadConfigFromSettings must run before connect(True) to replace the default credentials, and
''' connect(True) must succeed before any transfer, since the other methods assume an open session.
''' Failures mostly come back as False or Nothing, with text on eErrorMessage, rather than as
''' exceptions.
''' </summary>
Public Class pelritoFTP
    Private _client As Ftp

    ' Credential variables
    Private _sHostname As String = "ie1.hostedftp.com"
    ''' <summary>
    ''' These defaults hold until Configure is given a non-empty value or a non-zero port; 21 is the
    ''' standard FTP control port.
    ''' </summary>
    Private _iPort As Integer = 21
    Private _sUser As String = "DemoCompany"
    Private _sPassword As String = "<FTP_PASSWORD>"

    ''' <summary>
    ''' Several paths raise this twice, first a short label and then the exception text.
    ''' </summary>
    Public Event eErrorMessage(ByVal sMsg As String)
    Public Event eProgressMessage(ByVal sMsg As String)

    ''' <summary>
    ''' Connected means a client exists and its state is anything other than Disconnected.
    ''' </summary>
    Public Function isConnected() As Boolean
        If _client Is Nothing Then Return False
        If _client.State = FtpState.Disconnected Then Return False
        Return True
    End Function

    ''' <summary>
    ''' True connects and logs in; False disconnects and always returns False. Proxy and mode
    ''' settings are applied before Connect because they govern how the connection is made.
    ''' </summary>
    Public Function connect(ByVal bConnect As Boolean) As Boolean
        Dim pelritoCred As System.Net.NetworkCredential
        Dim pelritoProxyType As Rebex.Net.FtpProxyType
        Dim proxyuser As String
        Dim proxypass As String

        Dim proxyvalue As String = GetConfigSetting("PROXYTYPE")
        If proxyvalue <> "" Then
            ' A positive PROXYTYPE is converted to Rebex's FtpProxyType; with an HTTP CONNECT
            ' proxy and no proxy user, proxy authentication is turned off.
            If ToInt(proxyvalue) > 0 Then
                pelritoProxyType = ToInt(proxyvalue)

                proxyuser = GetConfigSetting("PROXYUSER")
                proxypass = GetConfigSetting("PROXYPASS")
                pelritoCred = New System.Net.NetworkCredential(proxyuser, proxypass)
                _client.Proxy = New Rebex.Net.FtpProxy(pelritoProxyType, GetConfigSetting("PROXYSERVER"), ToInt(GetConfigSetting("PROXYPORT")), pelritoCred)
                If pelritoProxyType = FtpProxyType.HttpConnect And proxyuser = "" Then
                    _client.Proxy.AuthenticationMethod = FtpProxyAuthentication.None
                End If

            End If
        End If

        ' Only the value 1 selects active mode; any other value leaves the client's default.
        If GetConfigSetting("ActiveFTP") = "1" Then
            _client.Passive = False
        End If

        ' iStep records the last stage reached, so the catch can tell an unreachable server (1)
        ' from a rejected login (2); any other stage, including 0 when disconnecting fails,
        ' reports Cerr with the stage and the host.
        Dim iStep As Integer = 0
        Try
            If bConnect Then
                RaiseEvent eProgressMessage("Connecting to cloud...")
                pauseForSecs(1)
                iStep = 1
                _client.Connect(_sHostname, _iPort)

                RaiseEvent eProgressMessage("Checking Credentials...")
                pauseForSecs(1)
                iStep = 2
                _client.Login(_sUser, _sPassword)
                RaiseEvent eProgressMessage("Credentials OK")
                pauseForSecs(1)
                iStep = 3
                ' UTF-8 names and binary transfers keep the bytes unchanged, so the size checks in
                ' SendToFTP and RetrieveFromFTP compare like with like.
                _client.Encoding = Encoding.UTF8
                _client.SetTransferType(FtpTransferType.Binary)
                Return True
            Else
                _client.Disconnect()
                RaiseEvent eProgressMessage("Disconnecting...")
                pauseForSecs(1)
                Return False
            End If
        Catch ex As Exception
            If iStep = 1 Then
                RaiseEvent eErrorMessage("Server unreachable")
                pauseForSecs(2)
                RaiseEvent eErrorMessage(ex.Message)
                pauseForSecs(1)
            ElseIf iStep = 2 Then
                RaiseEvent eErrorMessage("Company Login Failed")
                ' The half-open session is closed after a failed login, so a later isConnected
                ' sees it as disconnected.
                _client.Disconnect()
                pauseForSecs(1)
            Else
                RaiseEvent eErrorMessage("Cerr:" & iStep & " " & _sHostname)
                pauseForSecs(1)
            End If

            Return False

        End Try


    End Function
    ''' <summary>
    ''' Every error from CreateDirectory, including one for a folder that already exists, is
    ''' swallowed, so this can be called before each upload.
    ''' </summary>
    Public Function EnsureRemoteFolderExists(ByVal sRemoteFolder As String) As Boolean
        Try
            _client.CreateDirectory(sRemoteFolder)

        Catch
        End Try

        Return True


    End Function

    ''' <summary>
    ''' Uploads to a temporary name, checks the remote size against the local size, renames to the
    ''' final name and checks again. Any mismatch raises CheckFail and returns False, and the local
    ''' file is kept.
    ''' </summary>
    Public Function SendToFTP(ByVal sSourceName As String, ByVal sTargetName As String, ByVal bDeletLocalOnSuccess As Boolean) As Boolean

        Try
            'Transfer first to TMP then rename to actual name to ensure receiver does not pick it up
            Dim sTmp As String
            ' Ticks give each call its own temporary name, such as <folder>/<ticks>.TMP, in the
            ' target's folder, so the rename stays inside one directory.
            sTmp = Path.GetDirectoryName(sTargetName) & "/" & Now.Ticks & ".TMP"
            RaiseEvent eProgressMessage("#Send " & Path.GetFileName(sSourceName))

            If Not EnsureRemoteFolderExists(Path.GetDirectoryName(sTargetName)) Then
                Return False
            End If


            'Delete Target even if not exists to ensure file is overwritten always even dates are the same
            DeleteFromFTP(sTargetName)
            _client.PutFile(sSourceName, sTmp)

            'Check File Size
            If _client.GetFileLength(sTmp) <> pelritoUtils.GetFileLength(sSourceName) Then
                RaiseEvent eErrorMessage(Path.GetFileName(sSourceName) & ":" & "CheckFail")
                ' The temporary upload is removed; the target was already deleted, so nothing is
                ' left under the final name.
                DeleteFromFTP(sTmp)
                Return False
            End If
            _client.Rename(sTmp, sTargetName)
            ' The second check catches a rename that did not leave a file of the source's size
            ' under the final name.
            If _client.GetFileLength(sTargetName) <> pelritoUtils.GetFileLength(sSourceName) Then
                RaiseEvent eErrorMessage(Path.GetFileName(sSourceName) & ":" & "CheckFail")
                Return False
            End If

            ' The local file is deleted only after both size checks have passed.
            If bDeletLocalOnSuccess Then
                System.IO.File.Delete(sSourceName)
            End If
        Catch ex As Exception
            RaiseEvent eErrorMessage("SendErr" & ":" & Path.GetFileName(sSourceName))
            ' The dialog gets both full paths for diagnosis, while the event carries only the file
            ' name.
            ShowError(ex.Message & Environment.NewLine & "S: " & sSourceName & Environment.NewLine & "T: " & sTargetName)
            Return False
        End Try


        Return True
    End Function
    Public Function RenameFolder(ByVal sOriginalFolder As String, ByVal sNewFolder As String) As Boolean
        Try
            _client.Rename(sOriginalFolder, sNewFolder)
            Return True
        Catch ex As Exception
            ' A failure is reported under the same SendErr label that uploads use.
            RaiseEvent eErrorMessage("SendErr" & ":" & Path.GetFileName(sOriginalFolder))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Changes into sFolder, shows a message box at each stage, and returns entries as
    ''' \folder\name, or Nothing on error.
    ''' </summary>
    Public Function oldGetFileList(ByVal sFolder As String) As List(Of String)


        Dim r As New List(Of String)
        Try
            MessageBox.Show("Cd" & sFolder)
            _client.ChangeDirectory(sFolder)
            MessageBox.Show("OK")
            Dim lstInfo As FtpList
            lstInfo = _client.GetList
            MessageBox.Show("ListOK")
            For Each lsItem As FtpItem In lstInfo
                Dim sResult As String = "\" & sFolder & "\" & lsItem.Name
                r.Add(sResult)
            Next

        Catch ex As Exception
            RaiseEvent eErrorMessage("ErrFileList:" & sFolder)
            pauseForSecs(1)
            RaiseEvent eErrorMessage(ex.Message)
            Return Nothing
        End Try

        Return r


    End Function
    ''' <summary>
    ''' Returns each name as \sFolder\name; any error gives Nothing rather than an empty list, so
    ''' callers must check for Nothing.
    ''' </summary>
    Public Function GetFileList(ByVal sFolder As String) As List(Of String)

        Const TIMEOUT_DURING_TRANSFER As Integer = 60
        Dim r As New List(Of String)
        Try
            _client.ChangeDirectory(sFolder)

            ' The keep-alive interval is set before the listing, which runs as a transfer.
            _client.KeepAliveDuringTransferInterval = TIMEOUT_DURING_TRANSFER
            Dim slst() As String
            slst = _client.GetNameList()

            For Each s As String In slst
                Dim sResult As String = "\" & sFolder & "\" & s
                r.Add(sResult)

            Next
        Catch ex As Exception
            Return Nothing
        End Try

        Return r


    End Function
    ''' <summary>
    ''' Depth-first walk that appends each file to the caller's list as path=size, e.g. IN\a.txt=10
    ''' and then IN\B\c.txt=5. Each level is entered by its full path, and the first failure returns
    ''' False with r holding whatever was found so far.
    ''' </summary>
    Public Function GetRecursiveFileList(ByVal sFolder As String, ByVal r As List(Of String)) As Boolean

        Try
            _client.ChangeDirectory(sFolder)
            Dim lstInfo As FtpList
            ' The whole listing is fetched before recursing, so the directory changes made inside
            ' recursive calls do not disturb this loop.
            lstInfo = _client.GetList
            Dim fi As FtpItem
            For Each fi In lstInfo
                If fi.IsDirectory Then
                    If Not GetRecursiveFileList(sFolder & "\" & fi.Name, r) Then
                        Return False
                    End If
                ElseIf fi.IsFile Then
                    Dim sResult As String = sFolder & "\" & fi.Name & "=" & fi.Size.ToString
                    r.Add(sResult)
                End If


            Next

        Catch
            RaiseEvent eErrorMessage("ErrFileList:" & sFolder)
            Return False

        End Try


        Return True


    End Function

    Public Function RetrieveFromFTP(ByVal sRemoteFile As String, ByVal sLocalFile As String, ByVal bDeleteafterSuccess As Boolean) As Boolean
        ' Backslashes become forward slashes only for hosts whose name lacks this substring; the
        ' default host name contains it, so with the defaults the path is used as given.
        If Not _sHostname.Contains("hostedftp") Then
            sRemoteFile = sRemoteFile.Replace("\", "/")
        End If
        ' The temporary file sits beside sLocalFile, so a failed download never touches the
        ' existing local file.
        Dim sTmp As String = Path.GetDirectoryName(sLocalFile) & "\" & Now.Ticks & ".TMP"

        Try
            RaiseEvent eProgressMessage("#Retrieve " & Path.GetFileName(sRemoteFile))

            _client.GetFile(sRemoteFile, sTmp)
            If _client.GetFileLength(sRemoteFile) <> pelritoUtils.GetFileLength(sTmp) Then
                RaiseEvent eErrorMessage(Path.GetFileName(sLocalFile) & ":" & "CheckFail")
                DeleteFile(sTmp)
                Return False
            End If


            If Not CopyFile(sTmp, sLocalFile) Then
                RaiseEvent eErrorMessage(Path.GetFileName(sLocalFile) & ":" & "CopyFail")
                DeleteFile(sTmp)
                Return False
            End If
            DeleteFile(sTmp)


            ' The remote file is deleted only after the local copy has succeeded.
            If bDeleteafterSuccess Then
                _client.DeleteFile(sRemoteFile)
            End If
        Catch ex As Exception
            ' Any exception removes the temporary file before reporting.
            DeleteFile(sTmp)
            ShowError("1-" & ex.Message)
            RaiseEvent eErrorMessage("GetErr:" & Path.GetFileName(sRemoteFile))
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Makes one attempt; on failure, exceptions included, it pauses three seconds before returning
    ''' False. With no As clause, the result is an Object holding a Boolean.
    ''' </summary>
    Public Function RetryedRetrieve(ByVal sfile As String, ByVal sLocalFile As String, ByVal bDelAfterSucess As Boolean)
        Dim iretry As Integer = 0
        Try
            If RetrieveFromFTP(sfile, sLocalFile, bDelAfterSucess) Then
                Return True

            End If
        Catch ex As Exception
        End Try

        pauseForSecs(3)

        Return False
    End Function
    ''' <summary>
    ''' Same shape as RetryedRetrieve: one send, then a three-second pause before returning False.
    ''' </summary>
    Public Function RetryedSend(ByVal sLocalFile As String, ByVal sRemoteFile As String, ByVal bDelLocalOnSuccess As Boolean)
        Dim iretry As Integer = 0
        Try
            If SendToFTP(sLocalFile, sRemoteFile, bDelLocalOnSuccess) Then
                Return True

            End If
        Catch ex As Exception
        End Try

        pauseForSecs(3)

        Return False
    End Function

    Public Sub New()
        ' The client exists from construction, so connect can set proxy and mode on it before
        ' connecting.
        _client = New Ftp
    End Sub

    ''' <summary>
    ''' An empty string or a port of 0 keeps the current value, so a partly filled configuration
    ''' overrides only what it sets.
    ''' </summary>
    Public Sub Configure(ByVal sHostname As String, ByVal sUser As String, ByVal sPassword As String, ByVal iPort As Integer)
        If sHostname <> "" Then _sHostname = sHostname
        If sUser <> "" Then _sUser = sUser
        If sPassword <> "" Then _sPassword = sPassword
        If iPort <> 0 Then _iPort = iPort


    End Sub
    Private Function mkFTPLoginName(ByVal s As String) As String
        ' Spaces are removed and K- is prefixed, so North Yard becomes K-NorthYard.
        Dim s1 As String = s.Replace(" ", "")
        Return "K-" & s1

    End Function
    Public Sub ReadConfigFromSettings()
        Dim sFTPHOST As String = GetConfigSetting("FTPHOST")
        Dim iFTPPORT As Integer = ToInt(GetConfigSetting("FTPPORT"))
        Dim sFTPUSER As String = GetConfigSetting("FTPUSER")
        If sFTPUSER = "" Then
            ' With no FTPUSER, the login name is built from COMPANY; a port that converts to 0
            ' leaves the current one in place.
            sFTPUSER = mkFTPLoginName(GetConfigSetting("COMPANY"))
        End If
        Dim sFTPPASS As String = GetConfigSetting("FTPPASS")

        Me.Configure(sFTPHOST, sFTPUSER, sFTPPASS, iFTPPORT)


    End Sub

    ''' <summary>
    ''' Every delete error, a missing file included, is swallowed and True is returned, so this can
    ''' clear a target before an upload or rename.
    ''' </summary>
    Public Function DeleteFromFTP(ByVal sFile As String) As Boolean
        Try
            _client.DeleteFile(sFile)
        Catch
            Return True

        End Try

        Return True
    End Function


    ''' <summary>
    ''' The date comes back through ByRef so the Boolean can report failure; on failure dtDate keeps
    ''' its old value.
    ''' </summary>
    Public Function GetFTPFileTime(ByVal sFile As String, ByRef dtDate As Date) As Boolean
        Try
            dtDate = _client.GetFileDateTime(sFile)
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Function MoveFile(ByVal sSourceFile As String, ByVal sTargetFolder As String) As Boolean
        Try
            If Not EnsureRemoteFolderExists(sTargetFolder) Then Return False
            Dim sTarget As String = sTargetFolder & "/" & Path.GetFileName(sSourceFile)
            ' Any file with the same name in the target folder is deleted first, so the rename
            ' replaces it.
            DeleteFromFTP(sTarget)
            _client.Rename(sSourceFile, sTarget)
            Return True
        Catch
            Return False
        End Try
    End Function
    Public Function RenameFile(ByVal sSourceFile As String, ByVal sNewFileName As String) As Boolean
        Try

            ' The new name stays in the source's folder, and any existing file with that name is
            ' deleted first.
            Dim sTarget As String = Path.GetDirectoryName(sSourceFile) & "/" & sNewFileName
            DeleteFromFTP(sTarget)
            _client.Rename(sSourceFile, sTarget)
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Function GetFileLength(ByVal sRemoteFile As String) As Integer
        ' -1 means failure, whether the file is missing or the length exceeds Integer's range and
        ' CInt throws.
        Dim Result As Integer = -1
        Try
            Result = CInt(_client.GetFileLength(sRemoteFile))
        Catch
        End Try
        Return Result
    End Function

End Class
