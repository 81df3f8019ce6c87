Imports System.IO

''' <summary>
''' Block access to a file or device, with reads and writes that report failure instead of throwing.
''' </summary>
Friend Module BlockIO

    ''' <summary>
    ''' Read count bytes at offset into buffer at bufferOffset. A read that fails, comes up short or
    ''' takes longer than timeout milliseconds (0 or -1: no limit) answers False and leaves zeros there.
    ''' </summary>
    Friend Function TryRead(ByVal store As BlockStore, ByVal offset As Long, ByVal buffer As Byte(), ByVal count As Long, ByVal bufferOffset As Integer, ByVal timeout As Integer) As Boolean
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Dim done As Integer = 0
        Try
            SyncLock store
                store._stream.Position = offset
                Do While done < count
                    Dim read As Integer = store._stream.Read(buffer, bufferOffset + done, CInt(count) - done)
                    If read = 0 Then
                        Exit Do
                    End If
                    done += read
                Loop
            End SyncLock
        Catch ex As IOException
        End Try
        If done = count AndAlso (timeout <= 0 OrElse watch.ElapsedMilliseconds <= timeout) Then
            Return True
        End If
        Array.Clear(buffer, bufferOffset, CInt(count))
        Return False
    End Function

    ''' <summary>
    ''' A source opened for reading, or an image opened for reading and writing.
    ''' </summary>
    Friend NotInheritable Class BlockStore
        Friend ReadOnly _stream As FileStream
        Private ReadOnly _path As String
        Private ReadOnly _length As Long

        ''' <summary>
        ''' Open a source for reading.
        ''' </summary>
        Friend Sub New(ByVal path As String)
            _path = path
            _stream = New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            _length = MeasureLength()
        End Sub

        ''' <summary>
        ''' Open an image for reading and writing. A new image is created with the given length; an
        ''' existing one is kept as it is.
        ''' </summary>
        Friend Sub New(ByVal path As String, ByVal length As Long)
            _path = path
            Dim isNew As Boolean = Not File.Exists(path)
            _stream = New FileStream(path, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
            If isNew Then
                _stream.SetLength(length)
            End If
            _length = MeasureLength()
        End Sub

        ''' <summary>
        ''' On Linux the length is taken by seeking to the end, so that a block device reports its size.
        ''' </summary>
        Private Function MeasureLength() As Long
            If Platform.Current <> Platform.PlatformKind.Linux Then
                Return _stream.Length
            End If
            Dim fd As IntPtr = LibcNative.Open(_path, 0)
            Try
                Return LibcNative.LSeek(fd, 0, 2)
            Finally
                LibcNative.Close(fd)
            End Try
        End Function

        ''' <summary>
        ''' Write length bytes of data from bufferOffset at offset. The timeout reads as TryRead's.
        ''' </summary>
        Friend Function TryWrite(ByVal offset As Long, ByVal data As Byte(), ByVal length As Long, ByVal bufferOffset As Integer, ByVal timeout As Integer) As Boolean
            Dim watch As Stopwatch = Stopwatch.StartNew()
            Try
                SyncLock Me
                    _stream.Position = offset
                    _stream.Write(data, bufferOffset, CInt(length))
                End SyncLock
            Catch ex As IOException
                Return False
            End Try
            Return timeout <= 0 OrElse watch.ElapsedMilliseconds <= timeout
        End Function

        Friend Function GetLength() As Long
            Return _length
        End Function

        Friend Sub Close()
            _stream.Close()
        End Sub

        ''' <summary>
        ''' MD5 of the whole content.
        ''' </summary>
        Friend Function ComputeMd5() As Byte()
            Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
                Dim buffer As Byte() = New Byte(1048575) {}
                Dim offset As Long = 0
                While offset < _length
                    Dim count As Long = Math.Min(buffer.Length, _length - offset)
                    TryRead(Me, offset, buffer, count, 0, -1)
                    md5.TransformBlock(buffer, 0, CInt(count), Nothing, 0)
                    offset += count
                End While
                md5.TransformFinalBlock(buffer, 0, 0)
                Return md5.Hash
            End Using
        End Function

        Friend Function GetPath() As String
            Return _path
        End Function

        Friend Function GetDescription() As String
            Return _path & " (" & ImageHelpers.FormatBytes(_length) & ")"
        End Function
    End Class

End Module
