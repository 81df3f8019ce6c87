''' <summary>
''' Holds two integers as a plain value pair.
''' </summary>
Friend Structure IntPair
    Public First As Int32
    Public Second As Int32
End Structure
