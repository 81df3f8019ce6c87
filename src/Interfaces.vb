''' <summary>
''' Declares contracts for runnable work, for a byte channel that is read and written by index and
''' can be reset or sliced, and for sources that report readiness and yield a value, with typed
''' variants shadowing GetValue and GetSource.
''' </summary>
Friend Interface IRunnable
    Sub Run()
End Interface

Friend Interface IByteChannel
    Inherits IDisposable
    Function GetSize() As Int32
    Sub ReadAt(ByVal index As Int32, <System.Runtime.InteropServices.Out()> ByRef value As Byte)
    Sub WriteAt(ByVal index As Int32, ByRef value As Byte)
    Sub Reset()
    Function Slice() As IByteChannel
End Interface

Friend Interface ITypedSource(Of T)
    Inherits ISource, IRunnable
    Shadows Function GetValue() As T
End Interface

Friend Interface ISource
    Function IsReady() As Boolean
    Function GetValue() As Object
    Sub Start()
End Interface

Friend Interface IProvider
    Function GetSource() As ISource
End Interface

Friend Interface ITypedProvider(Of T)
    Inherits IProvider
    Shadows Function GetSource() As ITypedSource(Of T)
End Interface
