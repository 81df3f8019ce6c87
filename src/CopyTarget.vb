Imports System.IO
Imports System.Security.Cryptography
Imports System.Xml

''' <summary>
''' An extra copy, written in order, with a running MD5 of what it holds.
''' </summary>
Friend NotInheritable Class CopyTarget
    Private ReadOnly _path As String
    Private ReadOnly _stream As FileStream
    Private ReadOnly _md5 As MD5 = MD5.Create()
    Private _hash As Byte() = Nothing

    ''' <summary>
    ''' Start a new copy.
    ''' </summary>
    Friend Sub New(ByVal path As String)
        _path = path
        _stream = New FileStream(path, FileMode.Create, FileAccess.Write)
    End Sub

    ''' <summary>
    ''' Go on at the end of an existing copy, the running hash covering what it already holds.
    ''' </summary>
    Friend Sub New(ByVal path As String, ByVal hash As Byte())
        _path = path
        _hash = hash
        Dim existing As Byte() = File.ReadAllBytes(path)
        _md5.TransformBlock(existing, 0, existing.Length, Nothing, 0)
        _stream = New FileStream(path, FileMode.Append, FileAccess.Write)
    End Sub

    Friend Sub Write(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer)
        _stream.Write(buffer, offset, count)
        _stream.Flush()
        _md5.TransformBlock(buffer, offset, count, Nothing, 0)
    End Sub

    ''' <summary>
    ''' Finish the hash and close the file.
    ''' </summary>
    Friend Sub Finish()
        _md5.TransformFinalBlock(New Byte() {}, 0, 0)
        _hash = _md5.Hash
        _stream.Close()
    End Sub

    ''' <summary>
    ''' Close the file, the hash unfinished, so that a later session can go on with it. A close that
    ''' fails after a failed write is let pass: that write has left the session unfinished already.
    ''' </summary>
    Friend Sub Close()
        Try
            _stream.Close()
        Catch ex As IOException
        End Try
    End Sub

    Friend Function GetName() As String
        Return _path
    End Function

    Friend Function GetHash() As Byte()
        Return _hash
    End Function

    Friend Sub WriteXml(ByVal writer As XmlWriter)
        writer.WriteStartElement(ResourceStrings.GetString(258102606))
        writer.WriteAttributeString("Hash", If(_hash Is Nothing, String.Empty, BitConverter.ToString(_hash).Replace("-"c, " "c)))
        writer.WriteString(_path)
        writer.WriteEndElement()
    End Sub
End Class

Friend Module CopyTargets
    ''' <summary>
    ''' Make a target again from the element that CopyTarget.WriteXml wrote.
    ''' </summary>
    Friend Function FromXml(ByVal node As XmlNode) As CopyTarget
        Return New CopyTarget(node.InnerText, AppIcons.ParseHex(node.Attributes("Hash").Value))
    End Function
End Module
