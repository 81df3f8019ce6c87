Friend Module TimingCounters
    Friend BytesPerSecond As Long
    ''' <summary>
    ''' Bound 3 gives four slots, indices 0 through 3.
    ''' </summary>
    Friend Totals(3) As Long


    Friend Function GetBytesLeft(ByVal state As SystemReport.RunState) As Long
        SyncLock ImageCopier._currentJob
            Return ImageCopier._currentJob.Partitions(state).GetTotalSize()
        End SyncLock
    End Function
End Module
