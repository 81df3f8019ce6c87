' Keeps 1 MiB pages of a block store in memory and can spill evicted pages to a temporary overflow
' file. ReadBlock splits a request into page-sized pieces and gets each one through GetPage.
' GetPage looks the page up in one of 32 locked buckets, evicts the oldest page when the bucket is
' full, and fills the slot from the overflow file or else from the store. Writes go straight to
' the store without touching the page lists, falling back to sector-sized pieces. OpenDiskFile
' must run before any page can go to disk, and both speed measurements time random 1 MiB reads for
' ten seconds.
Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Provides a page cache on top of a block store, with an optional overflow file on disk.
''' </summary>
Friend NotInheritable Class PageCache
    ''' <summary>
    ''' A page goes to bucket (page start \ PageSize) Mod 32, and each bucket has its own lock, page
    ''' list and history, so readers of different pages seldom contend.
    ''' </summary>
    Private Const LockCount As Integer = 32
    Private Const PageSize As Integer = 1048576

    ''' <summary>
    ''' Zero means the store speed has not been measured yet.
    ''' </summary>
    Private _speed As Double = 0
    Private ReadOnly _locks(LockCount - 1) As ImageHelpers.EmptyState
    Friend _store As BlockIO.BlockStore
    ''' <summary>
    ''' Per bucket, maps a page's start offset in the store to its 1 MiB buffer.
    ''' </summary>
    Private ReadOnly _pages(LockCount - 1) As SortedList(Of Long, Byte())
    ''' <summary>
    ''' Per bucket, page start offsets in insertion order with the oldest at index 0; a cache hit
    ''' does not move an entry, so eviction is first-in first-out.
    ''' </summary>
    Private ReadOnly _history(LockCount - 1) As List(Of Long)
    ''' <summary>
    ''' Serializes every read and write on the store, across all buckets.
    ''' </summary>
    Private ReadOnly _storeLock As New ImageHelpers.EmptyState
    ''' <summary>
    ''' The default memory budget is a quarter of physical RAM in MiB, with at least 64: 16 GiB of
    ''' RAM gives 17179869184 \ 4194304 = 4096 MB.
    ''' </summary>
    Friend Settings As CacheSettings = New CacheSettings() With {.MemoryMegabytes = Math.Max(64L, CLng(My.Computer.Info.TotalPhysicalMemory) \ 4194304L)}
    ''' <summary>
    ''' While the handle stays invalid, pages are never saved to or loaded from disk.
    ''' </summary>
    Private _diskFile As IntPtr = NativeMethods.InvalidHandleValue
    Private ReadOnly _diskLock As New ImageHelpers.EmptyState
    ''' <summary>
    ''' End of the used area of the overflow file, growing one page at a time until the disk budget
    ''' is reached.
    ''' </summary>
    Private _nextDiskOffset As Long = 0
    ''' <summary>
    ''' Finds a page's node in _diskPages by its store offset, so lookups do not walk the list.
    ''' </summary>
    Private ReadOnly _diskIndex As New Dictionary(Of Long, LinkedListNode(Of DiskPage))
    ''' <summary>
    ''' Disk pages with the least recently used first; eviction takes the first node.
    ''' </summary>
    Private ReadOnly _diskPages As New LinkedList(Of DiskPage)

    Public Sub New(ByVal store As BlockIO.BlockStore)
        _store = store

        For i As Integer = 0 To LockCount - 1
            _locks(i) = New ImageHelpers.EmptyState
            ' The initial capacities come from the settings at construction; later limit changes
            ' are enforced by count checks, not by these capacities.
            _pages(i) = New SortedList(Of Long, Byte())(GetMaxPages)
            _history(i) = New List(Of Long)(GetMaxPages)
        Next
    End Sub

    ''' <summary>
    ''' Measures the read speed of the underlying store once and returns the stored value afterwards.
    ''' </summary>
    Friend Function GetMeasuredSpeed(ByVal owner As Form) As Double
        If _speed = 0 Then
            _speed = MeasureReadSpeed(owner)
        End If
        Return _speed
    End Function

    Private Function GetMaxPages() As Integer
        ' Pages allowed per bucket: 4096 MB gives 4096 pages, split over 32 buckets gives 128.
        Return CInt(Settings.GetMemoryBytes() \ PageSize \ LockCount) ' pages per cache
    End Function

    Friend Sub CloseStore()
        _store.Close()
    End Sub

    Friend Function GetStoreLength() As Long
        Return _store.GetLength()
    End Function

    Friend Sub ClearBuckets()
        For i As Integer = 0 To LockCount - 1
            SyncLock _locks(i)
                _pages(i).Clear()
                _history(i).Clear()
            End SyncLock
        Next
    End Sub

    Friend Sub WriteBlock(ByVal offset As Long, ByVal buffer() As Byte, ByVal count As Integer, ByVal bufferOffset As Integer)
        SyncLock _storeLock
            ' The whole range is tried in one call first; only if that fails is it rewritten piece
            ' by piece.
            If _store.TryWrite(offset, buffer, count, bufferOffset, -1) Then
                Exit Sub
            End If
            While count > 0
                Dim current As Long
                ' An unaligned start is first written up to the next 512-byte boundary; for offset
                ' 1000 and count 2000 that is 24 bytes, then three 512-byte pieces, then 440.
                If offset Mod 512 <> 0 Then
                    current = Math.Min(CLng(count), 512 - offset Mod 512)
                Else ' sector aligned
                    current = Math.Min(count, 512)
                End If
                _store.TryWrite(offset, buffer, current, bufferOffset, 0)    ' write sector 
                offset += current
                bufferOffset = CInt(bufferOffset + current)
                count = CInt(count - current)
            End While
        End SyncLock
    End Sub

    ''' <summary>
    ''' Check if a page is cached.
    ''' </summary>
    Friend Function ContainsPage(ByVal offset As Long) As Boolean
        ' For offset 3,500,000 the page starts at 3,145,728 (page 3), and the bucket is 3 Mod 32 =
        ' 3.
        Dim page As Long = ImageHelpers.RoundDownToMultiple(offset, PageSize)
        Dim bucket As Long = page \ PageSize Mod LockCount

        SyncLock _locks(CInt(bucket))
            Return _pages(CInt(bucket)).ContainsKey(page)
        End SyncLock
    End Function

    Private Sub ReadPageFromStore(ByVal offset As Long, ByVal page() As Byte)
        Dim position As Long
        ' The last page of the store may be short, so only the bytes left before the end are read;
        ' an offset past the end reads nothing.
        Dim current As Long = Math.Min(PageSize, GetStoreLength() - offset)
        If current < 0 Then
            Exit Sub
        End If

        SyncLock _storeLock
            ' If the device shows bad sector behaviour, read sector by sector
            If Not BlockIO.TryRead(_store, offset, page, current, 0, -1) Then
                For position = 0 To current - 1 Step 512
                    BlockIO.TryRead(_store, offset + position, page, 512L, CInt(position), -1)
                Next
            End If
        End SyncLock
    End Sub

    Friend Sub OpenDiskFile()
        If Platform.Current <> Platform.PlatformKind.Windows Then
            Throw New NotImplementedException()
        End If
        If Settings.DiskDirectory IsNot Nothing Then
            ' The file gets a random name in the configured directory; with no directory the
            ' handle stays invalid and the disk tier stays off.
            Dim fileName As String = AppIcons.WithTrailingSeparator(Settings.DiskDirectory) & Path.GetRandomFileName()
            _diskFile = NativeMethods.CreateFile(fileName, &H10000000UI, 1UI, IntPtr.Zero, 1UI, &H24000000UI, IntPtr.Zero)
        End If
    End Sub

    Private Sub SavePageToDisk(ByVal pageKey As Long, ByVal page() As Byte)
        Dim diskOffset As Long
        Dim oldest As LinkedListNode(Of DiskPage), node As LinkedListNode(Of DiskPage)
        Dim newPosition As Long
        Dim written As Integer

        If _diskFile = NativeMethods.InvalidHandleValue Then
            Exit Sub
        End If
        If Platform.Current <> Platform.PlatformKind.Windows Then
            Throw New NotImplementedException()
        End If

        SyncLock _diskLock
            ' A page already on disk keeps its existing slot and is not written again.
            If _diskIndex.ContainsKey(pageKey) Then
                Exit Sub
            End If
            diskOffset = -1
            ' When the disk budget is full (for example 4 GiB gives 4096 slots), the least
            ' recently used slot is taken over by the new page.
            If _diskPages.Count = Settings.DiskGigabytes * 1073741824L \ PageSize Then
                oldest = _diskPages.First
                diskOffset = oldest.Value.DiskOffset
                _diskIndex.Remove(oldest.Value.PageKey)
                _diskPages.Remove(oldest)
            End If
            Dim entry As DiskPage
            If diskOffset < 0 Then
                diskOffset = _nextDiskOffset
                _nextDiskOffset += PageSize
            End If
            Trace.Assert(diskOffset >= 0)
            entry = New DiskPage With {.DiskOffset = diskOffset, .PageKey = pageKey}
            NativeMethods.SetFilePointerEx(_diskFile, diskOffset, newPosition, 0)
            ' The array is pinned so the native write sees a fixed address; it is unpinned as soon
            ' as the call returns.
            Dim pin As GCHandle = GCHandle.Alloc(page, GCHandleType.Pinned)
            NativeMethods.WriteFile(_diskFile, pin.AddrOfPinnedObject(), PageSize, written, IntPtr.Zero)
            pin.Free()
            node = New LinkedListNode(Of DiskPage)(entry)
            _diskPages.AddLast(node)
            _diskIndex.Add(pageKey, node)
        End SyncLock
    End Sub

    Private Function LoadPageFromDisk(ByVal pageKey As Long, ByVal page() As Byte) As Boolean
        If _diskFile = NativeMethods.InvalidHandleValue Then
            Return False
        End If
        If Platform.Current <> Platform.PlatformKind.Windows Then
            Throw New NotImplementedException()
        End If

        SyncLock _diskLock
            Dim node As LinkedListNode(Of DiskPage) = Nothing
            If Not _diskIndex.TryGetValue(pageKey, node) Then
                Return False
            End If
            ' Moving the node to the end marks the page as most recently used, so it is the last
            ' to be reused.
            _diskPages.Remove(node)
            _diskPages.AddLast(node)
            Dim newPosition As Long
            Dim diskOffset As Long = node.Value.DiskOffset
            Dim bytesRead As Integer = 0
            newPosition = 0
            NativeMethods.SetFilePointerEx(_diskFile, diskOffset, newPosition, 0)
            Dim pin As GCHandle = GCHandle.Alloc(page, GCHandleType.Pinned)
            NativeMethods.ReadFile(_diskFile, pin.AddrOfPinnedObject(), PageSize, bytesRead, IntPtr.Zero)
            pin.Free()
        End SyncLock
        Return True
    End Function

    Private Function GetPage(ByVal offset As Long) As Byte()
        Dim history As List(Of Long)
        Dim page() As Byte = Nothing
        Dim bucket As Long = offset \ PageSize Mod LockCount

        SyncLock _locks(CInt(bucket))
            Dim pages As SortedList(Of Long, Byte()) = _pages(CInt(bucket))
            history = _history(CInt(bucket))
            If Not pages.TryGetValue(offset, page) Then
                ' This loop removes pages without saving them; it only acts when the limit has
                ' dropped below the bucket's current count.
                While history.Count > GetMaxPages()
                    pages.Remove(history(0))
                    history.RemoveAt(0)
                End While
                ' With a full bucket, the oldest page is saved to disk and its buffer is reused
                ' for the new page; the save must finish first because the buffer is overwritten
                ' below.
                If history.Count = GetMaxPages() Then
                    page = pages(history(0))
                    SavePageToDisk(history(0), page)
                    pages.Remove(history(0))
                    history.RemoveAt(0)
                Else
                    page = New Byte(PageSize - 1) {}
                End If
                ' The new page is registered before it is filled, so it becomes the newest entry
                ' in the history.
                _history(CInt(bucket)).Add(offset)
                _pages(CInt(bucket)).Add(offset, page)

                ' try to restore the page from the disk cache
                If Not LoadPageFromDisk(offset, page) Then
                    ReadPageFromStore(offset, page)
                End If
            End If
        End SyncLock

        Return page
    End Function

    Friend Sub ReadBlock(ByVal offset As Long, ByVal buffer() As Byte, ByVal count As Integer, ByVal bufferOffset As Integer)
        Trace.Assert(buffer IsNot Nothing, ResourceStrings.GetString(258099220))
        ' A start outside the store yields only zeros.
        If offset < 0 Or offset > GetStoreLength() Then
            Array.Clear(buffer, bufferOffset, count)
            Exit Sub
        End If
        ' Bytes past the end are zeroed: with length 10,000, offset 9,000 and count 2,000, 1,000
        ' bytes are copied and the last 1,000 cleared.
        If offset + count > GetStoreLength() Then
            Dim over As Long = offset + count - GetStoreLength()
            count = CInt(count - over)
            Array.Clear(buffer, bufferOffset + count, CInt(over))
        End If

        While count > 0
            Dim page As Long = ImageHelpers.RoundDownToMultiple(offset, PageSize)
            If page >= GetStoreLength() Then
                Array.Clear(buffer, bufferOffset, buffer.Length - bufferOffset)
                Exit Sub
            End If

            Dim pageOffset As Long = offset - page
            Trace.Assert(pageOffset >= 0)
            ' With pageOffset 354,272 at most 694,304 bytes come from this page, and the rest of
            ' the request moves on to the next page.
            Dim current As Long = Math.Min(PageSize - pageOffset, CLng(count))
            ' The bucket lock is held during the copy so no other thread can evict and reuse the
            ' returned buffer before it is copied. GetPage takes the same lock again, which is
            ' allowed on the same thread.
            SyncLock _locks(CInt(page \ PageSize Mod LockCount))
                Array.Copy(GetPage(page), pageOffset, buffer, bufferOffset, current)
            End SyncLock

            offset += current
            bufferOffset = CInt(bufferOffset + current)
            count = CInt(count - current)
        End While
    End Sub

    Friend Shared Function MeasureDiskSpeed(ByVal folder As String, ByVal owner As Form) As Double
        Dim written As UInteger
        Dim newPosition As Long
        If Platform.Current <> Platform.PlatformKind.Windows Then
            Throw New NotImplementedException()
        End If
        Dim handle As IntPtr
        Dim buffer As IntPtr
        Dim reads, i As Long
        Dim elapsed, speed As Double
        Dim started As DateTime = Now

        ' Returns 0 when AppIcons.GetFreeSpace(folder) is below 20 GiB (21474836480 bytes).
        If AppIcons.GetFreeSpace(folder) < 21474836480L Then
            Return 0
        End If
        handle = NativeMethods.CreateFile(AppIcons.WithTrailingSeparator(folder) & Path.GetRandomFileName(), &H10000000UI, 1UI, IntPtr.Zero, 1UI, &H24000000UI, IntPtr.Zero)
        If handle = NativeMethods.InvalidHandleValue Then
            Return 0
        End If
        buffer = Marshal.AllocHGlobal(PageSize)
        Try
            Using progress As Form = AppIcons.ShowProgress(String.Format(ResourceStrings.GetString(258099243), Path.GetPathRoot(folder)), owner)
                ' Writes 2049 pages (about 2 GiB) so that the random reads below have data to hit.
                For i = 0 To 2048
                    NativeMethods.WriteFile(handle, buffer, PageSize, written, IntPtr.Zero)
                Next
                Dim timer As DateTime = Now
                reads = 0
                Do
                    ' Each read starts at a whole page chosen among the first 2048 pages.
                    Dim position As Long = AppIcons.RandomLong(2048L) * PageSize
                    reads += 1
                    NativeMethods.SetFilePointerEx(handle, position, newPosition, 0)
                    NativeMethods.ReadFile(handle, buffer, PageSize, written, IntPtr.Zero)
                    elapsed = Now.Subtract(timer).TotalSeconds
                Loop While elapsed < 10
                progress.Close()
                ' Bytes per second: 500 reads in 10 s gives 1048576 × 500 / 10 = 52,428,800 (50
                ' MiB/s).
                speed = PageSize * reads / elapsed
                TraceLog.Log(ResourceStrings.GetString(258099252), Path.GetPathRoot(folder), ImageHelpers.FormatBytes(CLng(speed)), Now.Subtract(started).TotalSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return speed
            End Using
        Finally
            ' Runs on every path after the file opened, including the return inside the Using
            ' block; the early returns above allocate nothing.
            NativeMethods.CloseHandle(handle)
            Marshal.FreeHGlobal(buffer)
        End Try
    End Function

    Private Function MeasureReadSpeed(ByVal owner As Form) As Double
        Dim elapsed As Double
        Dim reads As Long
        Dim buffer() As Byte
        Dim speed As Double

        Using progress As Form = AppIcons.ShowProgress(String.Format(ResourceStrings.GetString(258099243), _store.GetPath()), owner)
            buffer = New Byte(PageSize - 1) {}
            Dim started As DateTime = Now
            elapsed = 0
            reads = 0
            Do
                reads += 1
                ' The start is 512-byte aligned and at least one page before the end, so each read
                ' is a full 1 MiB.
                Dim position As Long = ImageHelpers.RoundDownToMultiple(AppIcons.RandomLong(0L, GetStoreLength() - PageSize), 512L)
                BlockIO.TryRead(_store, position, buffer, buffer.Length, 0, 0)
                elapsed = Now.Subtract(started).TotalSeconds
            Loop While elapsed < 10
            progress.Close()
            speed = PageSize * reads / elapsed
            TraceLog.Log(ResourceStrings.GetString(258099301), _store.GetPath(), ImageHelpers.FormatBytes(CLng(speed)), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Return speed
        End Using
    End Function

    Friend Sub SetMemoryLimit(ByVal megabytes As Long)
        Settings.MemoryMegabytes = megabytes
        Dim bucket As Long
        Dim history As List(Of Long)
        Dim trimmed As Boolean = False
        For bucket = 0 To LockCount - 1
            SyncLock _locks(CInt(bucket))
                Dim pages As SortedList(Of Long, Byte()) = _pages(CInt(bucket))
                history = _history(CInt(bucket))
                ' Each bucket is trimmed from the oldest page onwards, and trimmed pages are
                ' dropped rather than saved to disk.
                While history.Count > GetMaxPages()
                    trimmed = True
                    pages.Remove(history(0))
                    history.RemoveAt(0)
                End While
            End SyncLock
        Next
        If trimmed Then
            ' Page buffers of 1 MiB live on the large object heap.
            GC.Collect()    ' attempt to unallocate LOH memory
        End If
    End Sub

    Friend NotInheritable Class CacheSettings
        Friend MemoryMegabytes As Long
        Friend DiskGigabytes As Long
        Friend DiskDirectory As String = Nothing

        Friend Function GetMemoryBytes() As Long
            Return MemoryMegabytes * 1048576L
        End Function

        Friend Function GetDiskBytes() As Long
            Return DiskGigabytes * 1073741824L
        End Function

        Public Overrides Function ToString() As String
            Dim text As String = String.Format(ResourceStrings.GetString(258099657), MemoryMegabytes)
            If DiskDirectory Is Nothing Then
                text &= ResourceStrings.GetString(258099695)
            Else
                ' Left(..., 2) keeps only the first two characters of the root, such as "C:" from
                ' "C:\".
                text &= String.Format(ResourceStrings.GetString(258099700), DiskGigabytes, Left(Path.GetPathRoot(DiskDirectory), 2))
            End If
            Return text
        End Function
    End Class

    Private NotInheritable Class DiskPage
        ''' <summary>
        ''' The page's start offset in the store, matching the keys of the memory buckets.
        ''' </summary>
        Friend PageKey As Long
        Friend DiskOffset As Long
    End Class

End Class
