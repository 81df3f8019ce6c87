Imports System.IO

''' <summary>
''' The forms' icon and small helpers for folders, dialogs, random numbers and hex text.
''' </summary>
Friend Module AppIcons
    Private ReadOnly _random As New Random()

    ''' <summary>
    ''' The forms' icon. The art is missing: this is a blank placeholder.
    ''' </summary>
    Friend Function FormIcon() As Icon
        Using bitmap As New Bitmap(16, 16)
            Return Icon.FromHandle(bitmap.GetHicon())
        End Using
    End Function

    ''' <summary>
    ''' The folder with one trailing directory separator.
    ''' </summary>
    Friend Function WithTrailingSeparator(ByVal folder As String) As String
        Return folder.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
    End Function

    ''' <summary>
    ''' Free bytes on the folder's drive.
    ''' </summary>
    Friend Function GetFreeSpace(ByVal folder As String) As Long
        Return New DriveInfo(Path.GetPathRoot(folder)).AvailableFreeSpace
    End Function

    ''' <summary>
    ''' Show a progress dialog with text, owned by owner and not modal. The caller closes it.
    ''' </summary>
    Friend Function ShowProgress(ByVal text As String, ByVal owner As Form) As Form
        Dim dialog As New ProgressDialog()
        dialog.InfoPanel.SetText(text)
        dialog.Show(owner)
        Return dialog
    End Function

    ''' <summary>
    ''' A random number in [0, max).
    ''' </summary>
    Friend Function RandomLong(ByVal max As Long) As Long
        Return RandomLong(0L, max)
    End Function

    ''' <summary>
    ''' A random number in [min, max).
    ''' </summary>
    Friend Function RandomLong(ByVal min As Long, ByVal max As Long) As Long
        SyncLock _random
            Return min + CLng(Math.Floor(_random.NextDouble() * (max - min)))
        End SyncLock
    End Function

    ''' <summary>
    ''' The bytes of space-separated hex pairs; empty text gives Nothing.
    ''' </summary>
    Friend Function ParseHex(ByVal text As String) As Byte()
        If text = String.Empty Then
            Return Nothing
        End If
        Return text.Split(" "c).Select(Function(pair) Convert.ToByte(pair, 16)).ToArray()
    End Function

    <Serializable()>
    Friend NotInheritable Class UnsupportedPlatformException
        Inherits Exception
    End Class
End Module
