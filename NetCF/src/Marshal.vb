' Wraps the Windows CE local-heap calls in coredll so managed code can hand native APIs such as
' SmsSendMessage raw unmanaged buffers. AllocHLocal hands out zero-filled fixed blocks,
' ReAllocHLocal resizes one, and FreeHLocal releases one. StringToHLocalUni and IntToHLocalUni
' build their blocks through AllocHLocal. The caller owns every block returned and must pass it to
' FreeHLocal, as SMS.SendMessage does.
Imports System
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Public NotInheritable Class Marshal
    Private Class WinApi
        Public Const LMEM_FIXED As Long = &H0
        Public Const LMEM_MOVEABLE As Long = &H2
        Public Const LMEM_ZEROINIT As Long = &H40
        ''' <summary>
        ''' Fixed plus zero-init, so every block comes back zeroed; StringToHLocalUni relies on this
        ''' for its string terminator.
        ''' </summary>
        Public Const LPTR As Long = (LMEM_FIXED Or LMEM_ZEROINIT)

        <DllImport("coredll.dll", EntryPoint:="LocalAlloc", SetLastError:=True)> _
        Public Shared Function LocalAlloc(ByVal uFlags As Integer, ByVal uBytes As Integer) As IntPtr
        End Function

        <DllImport("coredll.dll", EntryPoint:="LocalFree", SetLastError:=True)> _
        Public Shared Function LocalFree(ByVal hMem As IntPtr) As IntPtr
        End Function

        <DllImport("coredll.dll", EntryPoint:="LocalReAlloc", SetLastError:=True)> _
        Public Shared Function LocalReAlloc(ByVal hMem As IntPtr, ByVal uBytes As Long, ByVal fuFlags As Long) As IntPtr
        End Function

        Private Sub New()
        End Sub

    End Class

    Private Sub New()
    End Sub

    Public Shared Function AllocHLocal(ByVal cb As Integer) As IntPtr
        ' If LocalAlloc throws, the exception is swallowed and the function returns the default
        ' IntPtr.Zero, which callers test for.
        Try
            Return WinApi.LocalAlloc(WinApi.LPTR, cb)
        Catch ex As Exception
        End Try
    End Function

    Public Shared Sub FreeHLocal(ByVal hlocal As IntPtr)
        If hlocal <> IntPtr.Zero Then
            ' LocalFree returns NULL on success, so a nonzero result means failure;
            ' SetLastError:=True makes GetLastWin32Error meaningful here.
            If WinApi.LocalFree(hlocal) <> IntPtr.Zero Then
                Throw New Win32Exception(System.Runtime.InteropServices.Marshal.GetLastWin32Error())
            Else
                hlocal = IntPtr.Zero
            End If
        End If

    End Sub


    Public Shared Function ReAllocHLocal(ByVal pv As IntPtr, ByVal cb As Integer) As IntPtr
        Dim pResult As IntPtr
        ' LMEM_MOVEABLE lets the block move, so callers must use the returned pointer rather than
        ' pv.
        pResult = WinApi.LocalReAlloc(pv, cb, WinApi.LMEM_MOVEABLE)
        If pResult.ToInt32() = 0 Then
            Throw New OutOfMemoryException()
        End If

        Return pResult
    End Function

    Public Shared Function StringToHLocalUni(ByVal s As String) As IntPtr
        Dim hlocal As IntPtr
        Dim bsz As Integer

        If s Is Nothing Then
            Return IntPtr.Zero
        End If

        bsz = s.Length
        ' For example, "abc" gives 2 * (1 + 3) = 8 bytes: six for the characters and two for the
        ' terminator.
        bsz = 2 * (1 + bsz) ' Length doesn't count the terminating \0. We add 2 because we
        ' need to specify the number of bytes and each char takes 2 bytes.
        hlocal = Marshal.AllocHLocal(bsz)
        If hlocal.ToInt32() = 0 Then
            Throw New OutOfMemoryException()
        End If
        System.Runtime.InteropServices.Marshal.Copy(s.ToCharArray(), 0, hlocal, s.Length)
        Return hlocal
    End Function

    Public Shared Function IntToHLocalUni(ByVal s As Integer) As IntPtr
        Dim hlocal As IntPtr
        Dim bsz As Integer

        If s = 0 Then
            Return IntPtr.Zero
        End If

        ' SizeOf of a boxed Integer is 4, so bsz becomes 2 * (1 + 4) = 10 zero-filled bytes; s
        ' only decides whether a block is allocated.
        bsz = System.Runtime.InteropServices.Marshal.SizeOf(CObj(s))
        bsz = 2 * (1 + bsz) ' Length doesn't count the terminating \0. We add 2 because we
        ' need to specify the number of bytes and each char takes 2 bytes.
        hlocal = Marshal.AllocHLocal(bsz)
        If hlocal.ToInt32() = 0 Then
            Throw New OutOfMemoryException()
        End If
        Return hlocal


    End Function
End Class
