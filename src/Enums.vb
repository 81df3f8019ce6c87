Partial Friend NotInheritable Class SystemReport

    ''' <summary>
    ''' The pass a session is in. Its value indexes Partitions, ChunkSizes, Timeouts and TimingCounters.Totals.
    ''' </summary>
    Friend Enum RunState
        None = -1
        FastPass = 0
        SlowPass = 1
        RetryPass = 2
        Unreadable = 3
    End Enum

    ''' <summary>
    ''' Direct writes the targets while reading; Buffered writes them from the image after the passes.
    ''' </summary>
    Friend Enum LaunchMode
        Direct
        Buffered
    End Enum

End Class

Friend Enum SecureLevel
    None
End Enum

Partial Friend Module ImageCopier
    Friend Enum CopyState
        Idle
        Running
        PauseRequested
        Paused
        AbortRequested
        Finished
    End Enum
End Module
