' Allocates and frees native memory through the LocalAlloc, LocalFree and LocalReAlloc imports
' from coredll, and copies a String or Integer into a new block. AllocHLocal asks for LPTR, fixed
' and zero-filled memory, and the two copy functions rely on that zero fill. They raise
' OutOfMemoryException when no block comes back. Each non-zero handle goes back through
' FreeHLocal, and ReAllocHLocal returns a handle that may differ from the one passed in and
' replaces it.
Imports System.Runtime.InteropServices

Public NotInheritable Class Marshal

    Private Sub New()
    End Sub

    Public Shared Function AllocHLocal(ByVal cb As Integer) As IntPtr

        Dim wHandle As IntPtr

        Try
            wHandle = WinApi.LocalAlloc(WinApi.LPTR, cb)
        Catch ex As Exception
        End Try
        Return wHandle
    End Function

    Public Shared Sub FreeHLocal(ByVal hlocal As IntPtr)

        ' A zero handle is skipped. LocalFree returns zero on success, so any other result raises
        ' a Win32Exception with the error code saved because the import sets SetLastError.
        If hlocal.ToInt32() <> 0 Then
            If WinApi.LocalFree(hlocal).ToInt32() <> 0 Then
                Throw New System.ComponentModel.Win32Exception(System.Runtime.InteropServices.Marshal.GetLastWin32Error())
            End If
            hlocal = IntPtr.Zero
        End If
    End Sub

    Public Shared Function ReAllocHLocal(ByVal pv As IntPtr, ByVal cb As Integer) As IntPtr

        Dim wNewMem As IntPtr

        ' LMEM_MOVEABLE lets the block move in order to grow; a zero result means failure.
        wNewMem = WinApi.LocalReAlloc(pv, cb, WinApi.LMEM_MOVEABLE)
        If wNewMem.ToInt32() = 0 Then
            Throw New OutOfMemoryException
        End If
        Return wNewMem
    End Function

    Public Shared Function StringToHLocalUni(ByVal s As String) As IntPtr

        If s Is Nothing Then
            Return IntPtr.Zero
        Else
            Dim wNbrCar As Integer = s.Length
            ' Two bytes per character plus two for the terminator. Only the characters are copied,
            ' so the terminating null comes from the zero fill: "abc" takes 8 bytes.
            Dim wLongueur As Integer = 2 * (1 + wNbrCar)
            Dim wHLocal As IntPtr = AllocHLocal(wLongueur)
            If wHLocal.ToInt32() = 0 Then
                Throw New OutOfMemoryException
            Else
                System.Runtime.InteropServices.Marshal.Copy(s.ToCharArray(), 0, wHLocal, s.Length)
                Return wHLocal
            End If
        End If
    End Function

    Public Shared Function IntToHLocalUni(ByVal s As Integer) As IntPtr

        If s = 0 Then
            Return IntPtr.Zero
        Else
            Dim wNbrCar As Integer = System.Runtime.InteropServices.Marshal.SizeOf(s)
            ' SizeOf on an Integer is 4, so 10 zero-filled bytes that start with the value; a zero
            ' argument gets no block at all.
            Dim wLongueur As Integer = 2 * (1 + wNbrCar)
            Dim wHLocal As IntPtr = AllocHLocal(wLongueur)
            If wHLocal.ToInt32() = 0 Then
                Throw New OutOfMemoryException
            Else
                System.Runtime.InteropServices.Marshal.WriteInt32(wHLocal, s)
                Return wHLocal
            End If
        End If
    End Function

    Private Class WinApi

        Public Const LMEM_FIXED As Long = 0
        Public Const LMEM_MOVEABLE As Long = 2
        Public Const LMEM_ZEROINIT As Long = 64
        Public Const LPTR As Long = LMEM_FIXED Or LMEM_ZEROINIT

        <DllImport("coredll.dll", EntryPoint:="LocalAlloc", SetLastError:=True)> _
        Public Shared Function LocalAlloc(ByVal uFlags As Integer, ByVal uBytes As Integer) As IntPtr
        End Function

        <DllImport("coredll.dll", EntryPoint:="LocalFree", SetLastError:=True)> _
        Public Shared Function LocalFree(ByVal hMem As IntPtr) As IntPtr
        End Function

        <DllImport("coredll.dll", EntryPoint:="LocalReAlloc", SetLastError:=True)> _
        Public Shared Function LocalReAlloc(ByVal hMem As IntPtr, ByVal uBytes As Integer, ByVal fuFlags As Integer) As IntPtr
        End Function

        Private Sub New()
        End Sub
    End Class
End Class
