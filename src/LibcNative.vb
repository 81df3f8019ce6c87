' Declares libc entry points for symlink resolution, directory enumeration, raw file reads and
' ioctl, and decodes a zero-terminated UTF-8 name from native memory. The imports are shared and
' hold no state. ReadUtf8String is an instance method, so callers need a LibcNative object to use
' it. Handles returned by OpenDir stay native and must be handed back to CloseDir by the caller.
Imports System.Runtime.InteropServices

NotInheritable Class LibcNative
    ''' <summary>
    ''' readlink fills buf without a terminating zero and returns the byte count, or -1, so callers
    ''' must cut buf to the returned length.
    ''' </summary>
    <DllImport("libc", EntryPoint:="readlink", CharSet:=CharSet.Auto)>
    Friend Shared Function ReadLink(ByVal path As String, ByVal buf() As System.Byte, ByVal bufsiz As System.IntPtr) As System.IntPtr
    End Function

    <DllImport("libc", EntryPoint:="opendir")>
    Friend Shared Function OpenDir(ByVal dirname As String) As System.IntPtr
    End Function

    <DllImport("libc", EntryPoint:="readdir")>
    Friend Shared Function ReadDir(ByVal dirp As System.IntPtr) As System.IntPtr
    End Function

    <DllImport("libc", EntryPoint:="closedir")>
    Friend Shared Function CloseDir(ByVal dirp As System.IntPtr) As Integer
    End Function

    <DllImport("libc", EntryPoint:="open")>
    Friend Shared Function Open(ByVal pathname As String, ByVal flags As Integer) As System.IntPtr
    End Function

    <DllImport("libc", EntryPoint:="lseek")>
    Friend Shared Function LSeek(ByVal fd As System.IntPtr, ByVal offset As Long, ByVal whence As Integer) As Long
    End Function

    <DllImport("libc", EntryPoint:="read")>
    Friend Shared Function Read(ByVal fd As System.IntPtr, ByVal buf As System.IntPtr, ByVal count As Long) As Long
    End Function

    <DllImport("libc", EntryPoint:="close")>
    Friend Shared Function Close(ByVal fd As System.IntPtr) As Integer
    End Function

    ''' <summary>
    ''' SetLastError lets callers read errno through Marshal.GetLastWin32Error right after a failed
    ''' call. The other imports do not capture it.
    ''' </summary>
    <DllImport("libc", EntryPoint:="ioctl", SetLastError:=True)>
    Friend Shared Function Ioctl(ByVal handle As System.IntPtr, ByVal request As System.IntPtr, ByVal size As Byte()) As Integer
    End Function

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Scans forward for the terminating zero, then copies that many bytes and decodes them as
    ''' UTF-8. If the bytes after the offset are "a", "b", 0, the count stops at 2 and the result is
    ''' "ab".
    ''' </summary>
    Friend Function ReadUtf8String(ByVal link As System.IntPtr) As String
        System.Diagnostics.Trace.Assert(link <> System.IntPtr.Zero)

        ' punt - try to guess string length
        Dim name_len As Integer = 0
        ' Reading starts 8 bytes past link, and both passes must use this same offset.
        Dim name_ptr As System.IntPtr = New System.IntPtr(link.ToInt64() + 8)
        Dim buf As Byte

        Do
            buf = System.Runtime.InteropServices.Marshal.ReadByte(name_ptr)
            name_ptr = New System.IntPtr(name_ptr.ToInt64() + 1)
            If (buf = 0) Then
                Exit Do
            End If

            name_len += 1
        Loop

        ' When name_len is 0 this declares an empty array, so a zero in the first byte yields an
        ' empty string.
        Dim name_data(name_len - 1) As Byte
        name_ptr = New System.IntPtr(link.ToInt64() + 8)

        ' The second pass reads the memory again, so the native buffer must stay valid and
        ' unchanged between the two passes.
        For i As Integer = 0 To name_len - 1
            name_data(i) = System.Runtime.InteropServices.Marshal.ReadByte(name_ptr)
            name_ptr = New System.IntPtr(name_ptr.ToInt64() + 1)
        Next i

        Return System.Text.Encoding.UTF8.GetString(name_data)
    End Function
End Class
