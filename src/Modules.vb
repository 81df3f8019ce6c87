' Holds the helpers and the block copier behind an imaging run. The copier reads a source in
' chunks on the calling thread and hands each filled block through a queue of at most three to a
' writer thread, which writes it to the image and, in direct mode, also to every target. Shared
' module fields carry the job, the pause and abort state, the free block list and the speed
' sample, guarded by locks on the job and on the queue. CopyImage is the entry point, since it
' resets that state, starts the writer, runs the passes and waits for the writer before hashing
' and closing. A generic array pool keeps returned buffers per length for reuse, and small helpers
' read command-line switches and format byte counts for the status text.
Imports System.Threading

''' <summary>
''' Other generic methods module
''' </summary>
Friend Module ImageHelpers
    Private _text As String = Nothing

    'checking if the program was started with specific arguments-----------------------------------------
    ''' <summary>
    ''' check if there is an argument with a specific name on the command line when the program was started
    ''' </summary>
    ''' <param name="name"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function TryGetArgument(ByVal Name As String, ByRef value As String) As Boolean
        Dim arg As String, mid As String
        ' Each command-line element, the program path first, is compared against /NAME= or -NAME=
        ' ignoring case. The first match wins: for Name "src" and the element "-Src=D:\Img", value
        ' becomes "D:\Img". With no match, value is left as it was and False is returned.
        Name = Name.ToUpperInvariant
        ' len covers the leading slash or dash plus the equals sign, so for "src" it is 5 and Left
        ' takes "/SRC=". An element shorter than that comes back whole and can't match.
        Dim len As Integer = Name.Length + 2
        'loop over all arguments to see which were defined in the command line where the program was started
        For Each arg In System.Environment.GetCommandLineArgs
            mid = Microsoft.VisualBasic.Left(arg.ToUpperInvariant(), len)
            'if a match, then get the value and return true
            If mid = "/" + Name + "=" Or mid = "-" + Name + "=" Then
                ' Remove works on the original element, not the uppercased one, so the value keeps
                ' its case.
                value = arg.Remove(0, len)
                Return True
            End If
        Next
        'if no match then return false
        Return False
    End Function

    ''' <summary>
    ''' A byte count for people, in steps of 1024: 1536 gives 1.5 KB.
    ''' </summary>
    Friend Function FormatBytes(ByVal value As Long) As String
        Dim units As String() = {"bytes", "KB", "MB", "GB", "TB"}
        Dim size As Double = value
        Dim unit As Integer = 0
        ' Units stop at TB, so 1024 TB or more stays in TB instead of running past the array; Abs
        ' lets negative counts scale the same way.
        While Math.Abs(size) >= 1024 AndAlso unit < units.Length - 1
            size /= 1024
            unit += 1
        End While
        ' 0.## gives at most two decimals and drops trailing zeros: 1500000 bytes divides twice to
        ' 1.43 MB, and 2048 gives 2 KB.
        Return String.Format("{0:0.##} {1}", size, units(unit))
    End Function

    ''' <summary>
    ''' Adds what the remainder lacks of a full multiple: 10 with multiple 4 has remainder 2 and
    ''' gives 12, while 12 comes back unchanged. A multiple of zero makes Mod throw
    ''' DivideByZeroException.
    ''' </summary>
    Friend Function RoundUpToMultiple(ByVal value As Long, ByVal multiple As Long) As Long
        Dim remainder As Long = value Mod multiple
        If remainder = 0 Then
            Return value
        Else
            Return value + multiple - remainder
        End If
    End Function

    ''' <summary>
    ''' Drops the remainder: 10 with multiple 4 gives 8. A multiple of zero throws as in
    ''' RoundUpToMultiple.
    ''' </summary>
    Friend Function RoundDownToMultiple(ByVal value As Long, ByVal multiple As Long) As Long
        Dim remainder As Long = value Mod multiple
        If remainder = 0 Then
            Return value
        Else
            Return value - remainder
        End If
    End Function

    ''' <summary>
    ''' The pass of the running copy, its bytes done of its total, and the speed.
    ''' </summary>
    Friend Function GetStatusText() As String
        ' Needs a current job, since _currentJob starts as Nothing; the enum name of its state
        ' heads the text.
        Dim state As SystemReport.RunState = ImageCopier._currentJob.State
        Dim total As Long = TimingCounters.Totals(state)
        ' Done bytes are the pass total minus what TimingCounters still has left for that pass;
        ' the speed is the last sample the copier stored.
        Return String.Format("{0}: {1} of {2}, {3}/s", state, FormatBytes(total - TimingCounters.GetBytesLeft(state)), FormatBytes(total), FormatBytes(TimingCounters.BytesPerSecond))
    End Function

    Friend NotInheritable Class EmptyState
    End Class

End Module

''' <summary>
''' a buffer manager that manages buffers. Each buffer is an array with a specific length.
''' </summary>
Friend NotInheritable Class ArrayPool(Of T0)
    Inherits ArrayPoolBase(Of T0)

    ''' <summary>
    ''' Each bucket holds only buffers of exactly its key length, so a rent reuses a buffer only on
    ''' an exact length match.
    ''' </summary>
    Private ReadOnly m_buffer_queues As System.Collections.Concurrent.ConcurrentDictionary(Of Integer, ArrayBucket(Of T0())) 'the integer is the buffer length
    ''' <summary>
    ''' Passed to every bucket created here as its capacity.
    ''' </summary>
    Private ReadOnly m_max_ct_buffers_per_size As Integer

    'constructor-------------------------------------------------------------------------------------------
    ''' <summary>
    ''' construct a new buffer manager object that will manage a set of arrays called buffers.
    ''' When asked for a buffer of a specific length, the manager will search its reuse queue and return the first available buffer of that length.
    ''' If the reuse queue is empty, the manager will instantiate a new buffer with the requested length.
    ''' </summary>
    ''' <param name="max_ct_buffers_per_size">
    ''' the maximum ct of buffers that will be retained for any particular buffer size.
    ''' </param>
    ''' <remarks></remarks>
    Public Sub New(ByVal max_ct_buffers_per_size As Integer)
        MyBase.New()
        Me.m_buffer_queues = New System.Collections.Concurrent.ConcurrentDictionary(Of Integer, ArrayBucket(Of T0()))
        Me.m_max_ct_buffers_per_size = max_ct_buffers_per_size
    End Sub
    ''' <summary>
    ''' put this buffer in the manager's reuse queue.
    ''' This will signify that the buffer is no longer being used by the client.
    ''' </summary>
    ''' <param name="buffer"></param>
    ''' <remarks></remarks>
    Friend Overrides Sub [Return](ByVal buffer() As T0, ByVal max_wait_time As Integer, Optional ByVal do_clear_buffer_contents_array As Boolean = True)
        ' Null and empty buffers are dropped instead of pooled, so renting length zero always
        ' allocates.
        If buffer Is Nothing Then Return
        Dim buffer_len As Integer = buffer.Length
        If buffer_len = 0 Then Return

        'clear out the buffer before placing it in the buffer queue
        If do_clear_buffer_contents_array Then
            ' Clearing by default keeps one caller's data from reaching the next renter.
            System.Array.Clear(buffer, 0, buffer.Length)
        End If

        'get queue of buffers with this length.
        Dim buffer_queue As ArrayBucket(Of T0()) = Nothing
        ' TryGetValue avoids building a bucket when one exists. GetOrAdd then settles a race
        ' between threads returning the same length, and a bucket built by the losing thread is
        ' discarded.
        If Not Me.m_buffer_queues.TryGetValue(buffer_len, buffer_queue) Then
            buffer_queue = Me.m_buffer_queues.GetOrAdd(buffer_len, New ArrayBucket(Of T0())(Me.m_max_ct_buffers_per_size))
        End If

        buffer_queue.Put(buffer, max_wait_time)
        Return
    End Sub
    Friend Overrides Sub ReturnRange(ByVal buffer()() As T0, ByVal start_ix As Integer, ByVal end_ix As Integer, ByVal max_wait_time As Integer)
        ' start_ix and end_ix are both inclusive and must lie inside the array. A null slot is
        ' skipped by Return but still set to Nothing.
        If buffer Is Nothing OrElse UBound(buffer) < 0 Then Return
        For ix = start_ix To end_ix
            [Return](buffer(ix), max_wait_time)
            ' Removes the caller's reference, so the pooled buffer isn't reached through this
            ' array again.
            buffer(ix) = Nothing
        Next
        Return
    End Sub
    Friend Overrides Sub ReturnAll(ByVal buffer()() As T0, ByVal max_wait_time As Integer)
        If buffer Is Nothing OrElse UBound(buffer) < 0 Then Return
        ReturnRange(buffer, 0, UBound(buffer), max_wait_time)
        Return
    End Sub
    ''' <summary>
    ''' Takes buffers from the bucket of this length until ct_buffers are filled or a take fails,
    ''' then allocates the rest. With ct_buffers 5 and two pooled buffers, two are reused and three
    ''' are new; ct_buffers 0 gives an empty array.
    ''' </summary>
    Friend Overrides Function RentMany(ByVal ct_buffers As Integer, ByVal buffer_length As Integer, ByVal max_wait_time As Integer) As T0()()
        'Create an array of buffers
        'and return to the caller.
        Dim buffer_array(ct_buffers - 1)() As T0
        Dim ix As Integer = 0
        Dim buffer_queue As ArrayBucket(Of T0()) = Nothing
        If Not Me.m_buffer_queues.TryGetValue(buffer_length, buffer_queue) Then GoTo run_out
        Do
            If ix >= ct_buffers Then GoTo done
            If Not buffer_queue.TryTake(buffer_array(ix), max_wait_time) Then GoTo run_out
            ix += 1
        Loop
run_out:
        'buffer queue doesn't have enough buffers. Construct them directly
        While ix < ct_buffers
            ' Overwrites whatever a failed TryTake left in this slot.
            buffer_array(ix) = New T0(buffer_length - 1) {}
            ix += 1
        End While
done:
        Return buffer_array
    End Function
    Friend Overrides Function Rent(ByVal buffer_length As Integer, ByVal max_wait_time As Integer) As T0()
        ' Starts as an empty array that TryTake fills by reference. If no bucket exists or the
        ' take fails, it is replaced by a new buffer of the requested length.
        Dim buffer(-1) As T0
        Dim buffer_queue As ArrayBucket(Of T0()) = Nothing
        If Me.m_buffer_queues.TryGetValue(buffer_length, buffer_queue) AndAlso buffer_queue.TryTake(buffer, max_wait_time) Then
            Return buffer
        End If
        'buffer queue was empty or not defined for buffers this length. Construct directly
        buffer = New T0(buffer_length - 1) {}
        Return buffer
    End Function
    Friend Overrides Sub Clear()
        ' Drops every bucket with the buffers it holds; buffers still rented can be returned later
        ' and start new buckets.
        Me.m_buffer_queues.Clear()
        Return
    End Sub

End Class

<HideModuleName()>
<System.Diagnostics.DebuggerNonUserCode()>
Friend Module SettingsModule
    Friend Function GetSettings() As My.MySettings
        Return My.MySettings.Default
    End Function
End Module

Friend Partial Module ImageCopier
    ''' <summary>
    ''' Bytes the writer thread has handled, added with Interlocked and read with Interlocked in
    ''' EnqueueBlock for the speed sample.
    ''' </summary>
    Private _bytesWritten As Long
    ''' <summary>
    ''' The job being copied; it is also the lock object for its state, partitions, totals and
    ''' speed.
    ''' </summary>
    Friend _currentJob As SystemReport = Nothing
    Friend _cancelRequested As Boolean = False
    ''' <summary>
    ''' 4 MiB. Each CopyBlock sizes its data buffer from this when constructed, so a change affects
    ''' only blocks built afterwards.
    ''' </summary>
    Friend _blockSize As Integer = 4194304
    ''' <summary>
    ''' Polled between blocks by WaitWhilePaused; CopyImage sets Running at the start and Finished
    ''' at the end.
    ''' </summary>
    Friend _state As CopyState = CopyState.Idle
    ''' <summary>
    ''' Blocks the writer is done with, reused by GetBlock so buffers aren't reallocated per chunk.
    ''' </summary>
    Private _freeBlocks As New List(Of CopyBlock)
    ''' <summary>
    ''' Filled blocks waiting for the writer; every access locks the queue itself.
    ''' </summary>
    Private _writeQueue As New Queue(Of CopyBlock)
    ''' <summary>
    ''' Released once per enqueued block, so its count follows the queue length and the writer takes
    ''' one block per signal.
    ''' </summary>
    Private _queueSignal As New Semaphore(0, 999)
    ''' <summary>
    ''' Set by CopyImage once reading is over, telling the writer to stop after the queue is
    ''' drained.
    ''' </summary>
    Private _readDone As New ManualResetEvent(False)
    ''' <summary>
    ''' Set by the writer as it exits; CopyImage waits on it before hashing and closing.
    ''' </summary>
    Private _writerFinished As New AutoResetEvent(False)
    Private _ranges As List(Of ByteRange) = Nothing
    ''' <summary>
    ''' Start of the current speed window. With _lastSpeedBytes it yields bytes per second once more
    ''' than a second has passed.
    ''' </summary>
    Private _lastSpeedTime As DateTime = Now
    Private _lastSpeedBytes As Long = 0
    ''' <summary>
    ''' Set on any failed read or write. It keeps targets from being finished and the job from being
    ''' marked complete.
    ''' </summary>
    Private _incomplete As Boolean

    ''' <summary>
    ''' Takes the first free block or builds a new one; returning from inside SyncLock still
    ''' releases the lock.
    ''' </summary>
    Private Function GetBlock() As CopyBlock
        Dim block As CopyBlock = Nothing
        SyncLock _freeBlocks
            If _freeBlocks.Count = 0 Then
                Return New CopyBlock()
            End If
            block = _freeBlocks(0)
            _freeBlocks.RemoveAt(0)
        End SyncLock
        Return block
    End Function

    Private Sub ReleaseBlock(ByVal block As CopyBlock)
        SyncLock _freeBlocks
            _freeBlocks.Add(block)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Holds the reading thread between chunks. Running lets it go. PauseRequested first waits for
    ''' the write queue to drain, then moves to Paused. Paused, or any other state such as Idle,
    ''' keeps it sleeping in 10 ms steps. AbortRequested throws CopyAbortedException for CopyImage
    ''' to catch.
    ''' </summary>
    Private Sub WaitWhilePaused()
        Dim canRun As Boolean = False
        Do
            Select Case _state
                Case CopyState.Running
                    canRun = True
                Case CopyState.PauseRequested
                    WaitForQueueEmpty()
                    canRun = False
                    _state = CopyState.Paused
                Case CopyState.Paused
                    canRun = False
                Case CopyState.AbortRequested
                    Throw New CopyAbortedException()
            End Select
            If Not canRun Then
                Thread.Sleep(10)
            End If
        Loop While Not canRun
    End Sub

    Private Sub WriterLoop()
        Dim [handles] As WaitHandle() = New WaitHandle() {_queueSignal, _readDone}
        Dim block As CopyBlock
        Do
            ' WaitAny reports the lowest signalled index, so while blocks are queued the semaphore
            ' wins over _readDone and the queue is drained before the loop ends.
            If WaitHandle.WaitAny([handles]) = 1 Then
                _writerFinished.Set()
                Return
            End If
            SyncLock _writeQueue
                ' Every semaphore count has a queued block behind it, since EnqueueBlock adds and
                ' releases under the same lock.
                Trace.Assert(_writeQueue.Count > 0)
                block = _writeQueue.Dequeue()
            End SyncLock
            Try
                ' A failed write is recorded, but the block is still counted and recycled. In
                ' direct mode the same data also goes to each target; buffered mode copies to
                ' targets only after all passes.
                If Not _currentJob.Image.TryWrite(block._offset, block._data, block._length, 0, -1) Then
                    _incomplete = True
                End If
                If _currentJob.Mode = SystemReport.LaunchMode.Direct Then
                    For Each target As CopyTarget In _currentJob.Targets
                        target.Write(block._data, 0, CInt(block._length))
                    Next
                End If
                Interlocked.Add(_bytesWritten, block._length)
            Catch ex As Exception
                _incomplete = True
                TraceLog.Log(ResourceStrings.GetString(258099819) & ex.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End Try
            ReleaseBlock(block)
        Loop
    End Sub

    Friend Sub CopyImage()
        ' Clears state from any earlier run before the writer thread starts, so it sees fresh
        ' events and counters.
        _writerFinished.Reset()
        _readDone.Reset()
        _bytesWritten = 0
        _incomplete = False
        _lastSpeedBytes = 0
        _lastSpeedTime = Now
        _state = CopyState.Running
        Dim aborted As Boolean
        Dim mode As SystemReport.LaunchMode
        SyncLock _currentJob
            mode = _currentJob.Mode
        End SyncLock
        If mode = SystemReport.LaunchMode.Direct AndAlso _currentJob.Targets.Count > 0 Then
            _currentJob.TotalBytes = 0
        End If
        ' Fills totals for every state from FastPass to RetryPass by enum value, so the status
        ' text has a size for each before reading starts.
        For phase As SystemReport.RunState = SystemReport.RunState.FastPass To SystemReport.RunState.RetryPass
            UpdateTotal(phase)
        Next
        Dim writer As New Thread(AddressOf WriterLoop)
        writer.Start()
        aborted = False
        Select Case mode
            Case SystemReport.LaunchMode.Direct
                Try
                    CopyDirect()
                Catch ex As CopyAbortedException
                    aborted = True
                End Try
            Case SystemReport.LaunchMode.Buffered
                With _currentJob
                    ' Runs one pass per state, advancing State after each, until State reaches
                    ' Unreadable, which is never read. An abort leaves State at the interrupted
                    ' pass.
                    While .State <> SystemReport.RunState.Unreadable
                        Try
                            RunPass()
                        Catch ex As CopyAbortedException
                            aborted = True
                            Exit While
                        End Try
                        SyncLock _currentJob
                            .State += 1
                        End SyncLock
                    End While
                End With
        End Select
        ' Set only after every block is queued. The writer still drains the queue first, and
        ' waiting for it means the image holds all data before it is read back or hashed.
        _readDone.Set()
        _writerFinished.WaitOne(-1)
        ' Buffered mode writes the targets from the finished image, starting at TotalBytes. An I/O
        ' error marks the copy incomplete instead of failing it.
        If mode = SystemReport.LaunchMode.Buffered AndAlso Not aborted AndAlso _currentJob.Targets.Count > 0 Then
            Try
                CopyToTargets()
            Catch ex As CopyAbortedException
                aborted = True
            Catch ex As IO.IOException
                _incomplete = True
            End Try
        End If
        With _currentJob
            ' Both hashes are logged even after an abort or a failure, and before the image and
            ' source are closed.
            Dim hash As Byte() = .Source.ComputeMd5()
            TraceLog.WriteRecord(ResourceStrings.GetString(258099827), BitConverter.ToString(hash), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            hash = .Image.ComputeMd5()
            TraceLog.WriteRecord(ResourceStrings.GetString(258099864), BitConverter.ToString(hash), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            .Image.Close()
            .Source.Close()
            ' Targets are finished and the job marked complete only on a run with no abort and no
            ' failed read or write.
            If Not aborted AndAlso Not _incomplete Then
                For Each target As CopyTarget In _currentJob.Targets
                    target.Finish()
                Next
                .IsComplete = True
            End If
        End With
        _state = CopyState.Finished
    End Sub

    ''' <summary>
    ''' Reads the image back in 2 MiB pieces from TotalBytes up to the source length and writes each
    ''' piece to every target, so TotalBytes marks how far the targets have got. A 5 MiB source with
    ''' TotalBytes 0 gives pieces of 2, 2 and 1 MiB.
    ''' </summary>
    Private Sub CopyToTargets()
        With _currentJob
            _lastSpeedBytes = .TotalBytes
            Dim remaining As Long = .Source.GetLength() - .TotalBytes
            _lastSpeedTime = Now
            Dim buffer As Byte() = New Byte(2097151) {}
            Dim count As Long
            Dim elapsed As TimeSpan
            While remaining > 0
                WaitWhilePaused()
                count = Math.Min(remaining, CLng(buffer.Length))
                SyncLock _currentJob
                    ' A failed read sets _incomplete, and the loop carries on with the same write
                    ' and advance.
                    If Not BlockIO.TryRead(.Image, .TotalBytes, buffer, count, 0, -1) Then
                        _incomplete = True
                    End If
                    For Each target As CopyTarget In _currentJob.Targets
                        target.Write(buffer, 0, CInt(count))
                    Next
                    remaining -= count
                    .TotalBytes += count
                    elapsed = Now.Subtract(_lastSpeedTime)
                    ' Speed is resampled about once a second: 3 MiB over 1.5 s gives 2 MiB/s.
                    If elapsed.TotalSeconds > 1 Then
                        Dim bytes As Long = .TotalBytes - _lastSpeedBytes
                        _lastSpeedTime = Now
                        _lastSpeedBytes = .TotalBytes
                        TimingCounters.BytesPerSecond = CLng(bytes / elapsed.TotalSeconds)
                    End If
                End SyncLock
            End While
        End With
    End Sub

    ''' <summary>
    ''' The pause check comes first, so no new block joins the queue while a pause drains it.
    ''' </summary>
    Private Sub EnqueueBlock(ByVal block As CopyBlock)
        WaitWhilePaused()
        Dim hasRoom As Boolean
        Do
            SyncLock _writeQueue
                ' At most three blocks wait at once, which bounds memory to a few 4 MiB blocks.
                ' While the queue is full, it logs and retries every 50 ms.
                hasRoom = _writeQueue.Count < 3
            End SyncLock
            If Not hasRoom Then
                TraceLog.WriteRecord(ResourceStrings.GetString(258099901), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Thread.Sleep(50)
            End If
        Loop While Not hasRoom
        SyncLock _writeQueue
            _writeQueue.Enqueue(block)
            ' Release sits in the same lock as Enqueue, so the writer never sees a signal without
            ' a block.
            _queueSignal.Release()
        End SyncLock
        Dim updateSpeed As Boolean = False
        Dim elapsed As TimeSpan = Now.Subtract(_lastSpeedTime)
        Dim bytes As Long = 0
        ' Speed counts bytes written, not read: 8 MiB written over the last 2 s gives 4 MiB/s.
        If elapsed.TotalSeconds > 1 Then
            updateSpeed = True
            bytes = Interlocked.Read(_bytesWritten) - _lastSpeedBytes
            _lastSpeedTime = Now
            _lastSpeedBytes = Interlocked.Read(_bytesWritten)
        End If
        ' The value is stored under the job lock, like the other TimingCounters updates.
        SyncLock _currentJob
            If updateSpeed Then
                TimingCounters.BytesPerSecond = CLng(bytes / elapsed.TotalSeconds)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' FastPass measures the whole source, and every later state measures what its partition holds.
    ''' Callers already inside the job lock can call this, since SyncLock is reentrant on the same
    ''' thread.
    ''' </summary>
    Private Sub UpdateTotal(ByVal phase As SystemReport.RunState)
        SyncLock _currentJob
            With _currentJob
                If phase = SystemReport.RunState.FastPass Then
                    TimingCounters.Totals(phase) = .Source.GetLength()
                Else
                    TimingCounters.Totals(phase) = .Partitions(phase).GetTotalSize()
                End If
            End With
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reads each range of the current state's partition in chunks. Each chunk leaves that
    ''' partition, and an unreadable chunk moves into the next state's partition, so the following
    ''' pass retries it.
    ''' </summary>
    Private Sub RunPass()
        With _currentJob
            SyncLock _currentJob
                _ranges = .Partitions(.State).GetRanges()
                UpdateTotal(.State)
            End SyncLock
            Dim offset As Long
            Dim rangeIndex As Integer
            Dim chunk As Long, remaining As Long
            Dim block As CopyBlock
            Dim attempts As Long
            Dim attempt As Integer
            Dim success As Boolean
            For rangeIndex = 0 To _ranges.Count - 1
                offset = _ranges(rangeIndex).GetOffset()
                remaining = _ranges(rangeIndex).GetLength()
                TraceLog.WriteRecord(ResourceStrings.GetString(258099916), rangeIndex, _ranges.Count, offset, remaining, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                While remaining > 0
                    Dim chunkSize As Long
                    Dim timeout As Integer
                    ' Chunk size, attempts and timeout are read per chunk, so changes to the job
                    ' take effect on the next chunk; only RetryPass tries more than once.
                    SyncLock _currentJob
                        chunkSize = .ChunkSizes(.State)
                        If .State = SystemReport.RunState.RetryPass Then
                            attempts = .Retries
                        Else
                            attempts = 1
                        End If
                        timeout = .Timeouts(.State)
                    End SyncLock
                    ' A 1 MiB range with 256 KiB chunks becomes four reads; a last chunk shrinks
                    ' to what remains.
                    chunk = Math.Min(chunkSize, remaining)
                    block = GetBlock()
                    block._offset = offset
                    block._length = chunk
                    For attempt = 0 To CInt(attempts - 1)
                        success = BlockIO.TryRead(.Source, offset, block._data, chunk, 0, timeout)
                        If success Then
                            Exit For
                        End If
                    Next
                    ' The block is queued even after a failed read, so the image still receives a
                    ' block for that offset.
                    EnqueueBlock(block)
                    SyncLock _currentJob
                        .Partitions(.State).RemoveRange(offset, chunk)
                        If Not success Then
                            .Partitions(.State + 1).AddRange(offset, chunk)
                            TimingCounters.Totals(.State + 1) = .Partitions(.State + 1).GetTotalSize()
                        End If
                    End SyncLock
                    remaining -= chunk
                    offset += chunk
                End While
            Next
        End With
        ' The pass ends only once its blocks have left the queue.
        WaitForQueueEmpty()
    End Sub

    ''' <summary>
    ''' Makes one FastPass in which a failed chunk is retried in retry-sized pieces. A piece that
    ''' still fails goes straight to Unreadable instead of to a later pass.
    ''' </summary>
    Private Sub CopyDirect()
        With _currentJob
            Dim offset As Long, chunk As Long
            Dim rangeIndex As Integer
            Dim block As CopyBlock
            Dim remaining As Long
            Dim success As Boolean
            Dim retryChunkSize As Long
            Dim attempt As Integer
            Dim chunkSize As Long
            ' End of a region read with the retry chunk size after a full-size chunk failed.
            Dim slowZoneEnd As Long = 0
            SyncLock _currentJob
                Trace.Assert(.State = SystemReport.RunState.FastPass)
                _ranges = .Partitions(.State).GetRanges()
                TimingCounters.Totals(.State) = .Partitions(.State).GetTotalSize()
            End SyncLock
            Dim timeout As Integer
            For rangeIndex = 0 To _ranges.Count - 1
                offset = _ranges(rangeIndex).GetOffset()
                remaining = _ranges(rangeIndex).GetLength()
                TraceLog.WriteRecord(ResourceStrings.GetString(258099916), rangeIndex, _ranges.Count, offset, remaining, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                While remaining > 0
                    Dim retries As Long
                    Dim retryTimeout As Integer
                    SyncLock _currentJob
                        chunkSize = .ChunkSizes(.State)
                        retries = .Retries
                        timeout = .Timeouts(.State)
                        retryChunkSize = .ChunkSizes(SystemReport.RunState.RetryPass)
                        retryTimeout = .Timeouts(SystemReport.RunState.RetryPass)
                    End SyncLock
                    ' With 1 MiB chunks and 4 KiB retry chunks, a failure at offset 0 sets the
                    ' zone end to 1 MiB. Only the first 4 KiB is retried, and later reads up to 1
                    ' MiB use 4 KiB chunks with the normal timeout.
                    If offset < slowZoneEnd Then
                        chunkSize = retryChunkSize
                    End If
                    chunk = Math.Min(chunkSize, remaining)
                    block = GetBlock()
                    block._offset = offset
                    block._length = chunk
                    success = BlockIO.TryRead(.Source, offset, block._data, chunk, 0, timeout)
                    If Not success Then
                        ' Only a failure at full size moves the zone end, so a failure inside the
                        ' zone doesn't extend it.
                        If chunkSize > retryChunkSize Then
                            slowZoneEnd = offset + chunk
                        End If
                        chunk = Math.Min(retryChunkSize, remaining)
                        block._length = chunk
                        For attempt = 0 To CInt(retries - 1)
                            success = BlockIO.TryRead(.Source, offset, block._data, chunk, 0, retryTimeout)
                            TraceLog.WriteRecord(ResourceStrings.GetString(258099952), offset, chunk, timeout, success, attempt, Nothing, Nothing, Nothing, Nothing, Nothing)
                            If success Then
                                Exit For
                            End If
                        Next
                    End If
                    EnqueueBlock(block)
                    SyncLock _currentJob
                        .Partitions(.State).RemoveRange(offset, chunk)
                        If Not success Then
                            .Partitions(SystemReport.RunState.Unreadable).AddRange(offset, chunk)
                            TimingCounters.Totals(SystemReport.RunState.Unreadable) = .Partitions(SystemReport.RunState.Unreadable).GetTotalSize()
                        End If
                    End SyncLock
                    remaining -= chunk
                    offset += chunk
                End While
            Next
            WaitForQueueEmpty()
        End With
    End Sub

    ''' <summary>
    ''' Counts only queued blocks and polls every 50 ms; a block the writer has already dequeued may
    ''' still be in its write when this returns.
    ''' </summary>
    Private Sub WaitForQueueEmpty()
        Dim isEmpty As Boolean
        Do
            SyncLock _writeQueue
                isEmpty = _writeQueue.Count = 0
            End SyncLock
            If Not isEmpty Then
                Thread.Sleep(50)
            End If
        Loop While Not isEmpty
    End Sub

    ''' <summary>
    ''' Thrown from WaitWhilePaused to unwind a pass and caught in CopyImage.
    ''' </summary>
    <Serializable()>
    Private NotInheritable Class CopyAbortedException
        Inherits Exception
    End Class

    Private NotInheritable Class CopyBlock
        Friend _offset As Long
        Friend _length As Long
        ''' <summary>
        ''' Sized once, at construction, from _blockSize.
        ''' </summary>
        Friend _data As Byte() = New Byte(_blockSize - 1) {}
        Friend _isPending As Boolean
    End Class
End Module
