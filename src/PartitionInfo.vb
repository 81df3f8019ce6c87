Imports System.Xml

''' <summary>
''' The ordered set of byte ranges still to read in one pass. Ranges never touch each other.
''' </summary>
Friend NotInheritable Class PartitionInfo
    ''' <summary>
    ''' Kept sorted by offset. AddRange merges any range that overlaps the new one or shares an end
    ''' point with it, so at least one byte always lies between two stored ranges. RemoveRange only
    ''' cuts ranges, so it keeps both rules.
    ''' </summary>
    Private ReadOnly _ranges As New List(Of ByteRange)

    ''' <summary>
    ''' Add a range, merging it with the ranges it touches.
    ''' </summary>
    Friend Sub AddRange(ByVal offset As Long, ByVal length As Long)
        Dim [end] As Long = offset + length
        Dim index As Integer = 0
        ' Skips the ranges that end strictly before offset. A range ending exactly at offset stops
        ' the scan, so it is merged rather than left touching the new range.
        While index < _ranges.Count AndAlso _ranges(index).GetOffset() + _ranges(index).GetLength() < offset
            index += 1
        End While
        ' Takes in every range that starts at or before the new end and widens offset and end to
        ' cover it. The merged range then goes in at index, which keeps the order. Example: with
        ' [100,150) and [200,250) stored, adding (150,50) gives end 200, absorbs both and leaves
        ' [100,250).
        While index < _ranges.Count AndAlso _ranges(index).GetOffset() <= [end]
            offset = Math.Min(offset, _ranges(index).GetOffset())
            [end] = Math.Max([end], _ranges(index).GetOffset() + _ranges(index).GetLength())
            _ranges.RemoveAt(index)
        End While
        _ranges.Insert(index, New ByteRange(offset, [end] - offset))
    End Sub

    ''' <summary>
    ''' Remove a range, splitting a range that holds it.
    ''' </summary>
    Friend Sub RemoveRange(ByVal offset As Long, ByVal length As Long)
        Dim [end] As Long = offset + length
        ' Walks backwards, so RemoveAt and the inserts at index never shift a range not yet
        ' visited. The tail is inserted first and the head second at the same index, which leaves
        ' the head in front. Example: removing (120,10) from [100,250) leaves [100,120) and
        ' [130,250).
        For index As Integer = _ranges.Count - 1 To 0 Step -1
            Dim range As ByteRange = _ranges(index)
            Dim rangeEnd As Long = range.GetOffset() + range.GetLength()
            If range.GetOffset() < [end] AndAlso rangeEnd > offset Then
                _ranges.RemoveAt(index)
                If rangeEnd > [end] Then
                    _ranges.Insert(index, New ByteRange([end], rangeEnd - [end]))
                End If
                If range.GetOffset() < offset Then
                    _ranges.Insert(index, New ByteRange(range.GetOffset(), offset - range.GetOffset()))
                End If
            End If
        Next
    End Sub

    Friend Function GetRanges() As List(Of ByteRange)
        ' Answers a copy, so a caller may loop over it while the set changes, and the copy does
        ' not follow later changes.
        Return New List(Of ByteRange)(_ranges)
    End Function

    Friend Function GetTotalSize() As Long
        Return _ranges.Sum(Function(range) range.GetLength())
    End Function

    Friend Function GetRangeCount() As Integer
        Return _ranges.Count
    End Function

    ''' <summary>
    ''' Write the ranges as offset,length pairs separated by spaces.
    ''' </summary>
    Friend Sub WriteXml(ByVal writer As XmlWriter)
        ' An empty set writes empty text. ReadXml drops empty entries, so that text reads back as
        ' an empty set. ReadXml rebuilds the set through AddRange, which restores the order and
        ' the merging.
        writer.WriteElementString(ResourceStrings.GetString(258100178), String.Join(" ", _ranges.Select(Function(range) CStr(range.GetOffset()) & "," & CStr(range.GetLength()))))
    End Sub

    Friend Sub ReadXml(ByVal node As XmlNode)
        For Each pair As String In node.InnerText.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim values As String() = pair.Split(","c)
            AddRange(CLng(values(0)), CLng(values(1)))
        Next
    End Sub
End Class

Friend NotInheritable Class ByteRange
    Private ReadOnly _offset As Long
    Private ReadOnly _length As Long

    Friend Sub New(ByVal offset As Long, ByVal length As Long)
        _offset = offset
        _length = length
    End Sub

    Friend Function GetOffset() As Long
        Return _offset
    End Function

    Friend Function GetLength() As Long
        Return _length
    End Function
End Class
