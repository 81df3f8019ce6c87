''' <summary>
''' Keeps up to a fixed number of reusable T instances in an ArrayBucket, handing them out on Rent
''' and taking them back on Release. Rent does not fail when the bucket is empty: it builds a new T
''' if the bucket yields nothing within the wait.
''' </summary>
NotInheritable Class ObjectPool(Of T As New)
    Inherits ObjectPoolHelper(Of T)

    Private _pool As ArrayBucket(Of T) = Nothing

    Private ReadOnly _capacity As Integer

    Public Sub New(ByVal poolCapacity As Integer)
        MyBase.New()
        _capacity = poolCapacity
        _pool = New ArrayBucket(Of T)(_capacity)
    End Sub

    ''' <summary>
    ''' maxWaitTime goes straight to TryTake. A new instance is created only when that take fails,
    ''' so pooled objects keep whatever state they had when they were released.
    ''' </summary>
    Friend Overrides Function Rent(ByVal maxWaitTime As Integer) As T
        Dim rv As T = Nothing

        If (_pool.TryTake(rv, maxWaitTime) = True) Then
            Return rv
        Else
            Return New T()
        End If
    End Function

    Friend Overrides Sub Release(ByVal ec As List(Of T), ByVal maxWaitTime As Integer)
        Dim itemCount As Integer = ec.Count
        ' An empty list returns without touching the bucket.
        If (itemCount = 0) Then
            Return
        Else
            For i As Integer = 0 To itemCount - 1
                _pool.Put(ec.Item(i), maxWaitTime)
            Next
        End If
    End Sub

    Friend Overrides Sub Release(ByVal ec As T, ByVal maxWaitTime As Integer)
        _pool.Put(ec, maxWaitTime)
    End Sub

    ''' <summary>
    ''' Swaps in a fresh bucket of the original capacity, so items pooled before the call are no
    ''' longer handed out.
    ''' </summary>
    Friend Overrides Sub Reset()
        _pool = New ArrayBucket(Of T)(_capacity)
    End Sub

    Friend Overrides Function GetCount() As Integer
        Return _pool.Size()
    End Function
End Class
