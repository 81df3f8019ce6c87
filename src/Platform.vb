Imports System.Runtime.InteropServices

''' <summary>
''' The platform the program runs on, and its memory.
''' </summary>
Friend NotInheritable Class Platform

    Friend Enum PlatformKind
        Windows = 0
        Linux
    End Enum

    Friend Shared ReadOnly Property Current As PlatformKind
        Get
            ' Every platform that reports PlatformID.Unix counts as Linux here, so
            ' BlockStore.MeasureLength takes the libc lseek path there. Everything else counts as
            ' Windows.
            If Environment.OSVersion.Platform = PlatformID.Unix Then
                Return PlatformKind.Linux
            End If
            Return PlatformKind.Windows
        End Get
    End Property

    Friend NotInheritable Class Memory
        Friend Shared Function GetTotalBytes() As Long
            ' TotalPhysicalMemory is an unsigned byte count; CLng turns it into a signed Long.
            Return CLng(My.Computer.Info.TotalPhysicalMemory)
        End Function
    End Class

End Class

''' <summary>
''' kernel32 calls for the page cache's overflow file on Windows.
''' </summary>
Friend NotInheritable Class NativeMethods
    ''' <summary>
    ''' The INVALID_HANDLE_VALUE that CreateFileW answers on failure. A handle is checked against
    ''' this value, not against zero.
    ''' </summary>
    Friend Shared ReadOnly InvalidHandleValue As New IntPtr(-1)

    ''' <summary>
    ''' SetLastError lets Marshal.GetLastWin32Error give the Win32 error code after a call fails.
    ''' </summary>
    <DllImport("kernel32", EntryPoint:="CreateFileW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Shared Function CreateFile(ByVal fileName As String, ByVal desiredAccess As UInteger, ByVal shareMode As UInteger, ByVal securityAttributes As IntPtr, ByVal creationDisposition As UInteger, ByVal flagsAndAttributes As UInteger, ByVal templateFile As IntPtr) As IntPtr
    End Function

    <DllImport("kernel32", EntryPoint:="SetFilePointerEx", SetLastError:=True)>
    Friend Shared Function SetFilePointerEx(ByVal file As IntPtr, ByVal distance As Long, ByRef newPosition As Long, ByVal moveMethod As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' buffer is an unmanaged pointer, so the memory must stay in place for the whole call. read
    ''' reports the bytes actually read, which can be fewer than count.
    ''' </summary>
    <DllImport("kernel32", EntryPoint:="ReadFile", SetLastError:=True)>
    Friend Shared Function ReadFile(ByVal file As IntPtr, ByVal buffer As IntPtr, ByVal count As UInteger, ByRef read As UInteger, ByVal overlapped As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' written reports the bytes actually written, which can be fewer than count, so a caller
    ''' checks it as well as the return value.
    ''' </summary>
    <DllImport("kernel32", EntryPoint:="WriteFile", SetLastError:=True)>
    Friend Shared Function WriteFile(ByVal file As IntPtr, ByVal buffer As IntPtr, ByVal count As UInteger, ByRef written As UInteger, ByVal overlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32", EntryPoint:="CloseHandle", SetLastError:=True)>
    Friend Shared Function CloseHandle(ByVal handle As IntPtr) As Boolean
    End Function
End Class
