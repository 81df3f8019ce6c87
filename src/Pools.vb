''' <summary>
''' Base of ObjectPool.
''' </summary>
Friend MustInherit Class ObjectPoolHelper(Of T As New)
    ''' <summary>
    ''' The New constraint requires T to have a public parameterless constructor. maxWaitTime bounds
    ''' how long a call may wait.
    ''' </summary>
    Friend MustOverride Function Rent(ByVal maxWaitTime As Integer) As T
    Friend MustOverride Sub Release(ByVal ec As List(Of T), ByVal maxWaitTime As Integer)
    Friend MustOverride Sub Release(ByVal ec As T, ByVal maxWaitTime As Integer)
    Friend MustOverride Sub Reset()
    Friend MustOverride Function GetCount() As Integer
End Class

''' <summary>
''' Base of ArrayPool.
''' </summary>
Friend MustInherit Class ArrayPoolBase(Of T0)
    ''' <summary>
    ''' do_clear_buffer_contents_array is True for a caller that leaves it out.
    ''' </summary>
    Friend MustOverride Sub [Return](ByVal buffer() As T0, ByVal max_wait_time As Integer, Optional ByVal do_clear_buffer_contents_array As Boolean = True)
    Friend MustOverride Sub ReturnRange(ByVal buffer()() As T0, ByVal start_ix As Integer, ByVal end_ix As Integer, ByVal max_wait_time As Integer)
    Friend MustOverride Sub ReturnAll(ByVal buffer()() As T0, ByVal max_wait_time As Integer)
    Friend MustOverride Function RentMany(ByVal ct_buffers As Integer, ByVal buffer_length As Integer, ByVal max_wait_time As Integer) As T0()()
    Friend MustOverride Function Rent(ByVal buffer_length As Integer, ByVal max_wait_time As Integer) As T0()
    Friend MustOverride Sub Clear()
End Class

''' <summary>
''' A bounded bucket of items that waits a given time for room or for an item.
''' </summary>
Friend NotInheritable Class ArrayBucket(Of T)
    ''' <summary>
    ''' A BlockingCollection with a capacity is bounded, so adding waits while it is full and taking
    ''' waits while it is empty.
    ''' </summary>
    Private ReadOnly _items As System.Collections.Concurrent.BlockingCollection(Of T)

    Friend Sub New(ByVal capacity As Integer)
        _items = New System.Collections.Concurrent.BlockingCollection(Of T)(capacity)
    End Sub

    Friend Sub Put(ByVal item As T, ByVal maxWaitTime As Integer)
        ' If no room frees up within maxWaitTime milliseconds, TryAdd answers False and the item
        ' is not kept; Put passes on no result. A wait of -1 waits without limit and 0 does not
        ' wait.
        _items.TryAdd(item, maxWaitTime)
    End Sub

    Friend Function TryTake(ByRef item As T, ByVal maxWaitTime As Integer) As Boolean
        ' Answers False when nothing arrives within maxWaitTime milliseconds; item then holds T's
        ' default value.
        Return _items.TryTake(item, maxWaitTime)
    End Function

    Friend Function Size() As Integer
        ' The count can change as soon as it is read when other threads put or take.
        Return _items.Count
    End Function
End Class
