Imports System.IO
Imports System.Xml

''' <summary>
''' Report of an imaging session, saved to and loaded from an XML file.
''' </summary>
Partial Friend NotInheritable Class SystemReport

    Friend Title As String = String.Empty
    Friend State As RunState = RunState.None
    Friend Mode As LaunchMode
    Friend ChunkSizes As Long() = New Long(3) {}
    Friend Retries As Integer
    Friend Timeouts As Integer() = New Integer(3) {}
    Friend Protection As SecureLevel
    Friend Model As String = String.Empty
    Friend Digest As Byte() = Nothing
    Friend Partitions As PartitionInfo() = New PartitionInfo(3) {}
    Friend Source As BlockStore = Nothing
    Friend Image As BlockStore = Nothing
    Friend Targets As New List(Of CopyTarget)()
    Friend TotalBytes As Long = 0L
    Friend IsComplete As Boolean = False
    Friend SourcePath As String = String.Empty
    Friend ImagePath As String = String.Empty

    ''' <summary>
    ''' Elements that must occur exactly once in a report file.
    ''' </summary>
    Private requiredElements As String() = New String() {ResourceStrings.GetString(258083266), ResourceStrings.GetString(258083287), ResourceStrings.GetString(258083308), ResourceStrings.GetString(258083327), ResourceStrings.GetString(258083314), ResourceStrings.GetString(258082847), ResourceStrings.GetString(258082860), ResourceStrings.GetString(258082874)}

    ''' <summary>
    ''' Write the report to an XML file.
    ''' </summary>
    ''' <param name="fileName">File to write.</param>
    Private Sub WriteDocument(fileName As String)

        Dim settings As New XmlWriterSettings() With {.Indent = True}
        Dim writer As XmlWriter = XmlWriter.Create(fileName, settings)

        writer.WriteStartDocument(True)
        writer.WriteStartElement(ResourceStrings.GetString(258082887))

        Try
            writer.WriteElementString(ResourceStrings.GetString(258082905), CStr(IsComplete))
            writer.WriteElementString(ResourceStrings.GetString(258083266), CStr(CInt(State)))
            writer.WriteElementString(ResourceStrings.GetString(258083287), CStr(CInt(Mode)))
            writer.WriteElementString(ResourceStrings.GetString(258083308), Source.GetPath())
            writer.WriteElementString(ResourceStrings.GetString(258083327), Image.GetPath())
            writer.WriteElementString(ResourceStrings.GetString(258083314), CStr(CInt(Protection)))
            writer.WriteElementString(ResourceStrings.GetString(258082847), Model)

            If (Digest IsNot Nothing) Then
                writer.WriteElementString(ResourceStrings.GetString(258082860), BitConverter.ToString(Digest).Replace("-"c, " "c))
            Else
                writer.WriteElementString(ResourceStrings.GetString(258082860), String.Empty)
            End If

            writer.WriteElementString(ResourceStrings.GetString(258082874), CStr(TotalBytes))

            For index As Integer = 0 To 3
                writer.WriteStartElement(ResourceStrings.GetString(258082922))
                writer.WriteAttributeString(ResourceStrings.GetString(258102593), index.ToString())
                Partitions(index).WriteXml(writer)
                writer.WriteEndElement()
            Next

            For Each target As CopyTarget In Targets
                target.WriteXml(writer)
            Next

        Finally
            writer.WriteEndElement()
            writer.WriteEndDocument()
            writer.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Save the report, writing a temporary file first and then moving it over the target.
    ''' </summary>
    ''' <param name="fileName">File to save to.</param>
    Friend Sub Save(fileName As String)

        Dim tempFileName As String = fileName + ResourceStrings.GetString(258082942)
        WriteDocument(tempFileName)
        FileIO.FileSystem.MoveFile(tempFileName, fileName, True)

    End Sub

    ''' <summary>
    ''' Load the report from an XML file.
    ''' </summary>
    ''' <param name="fileName">File to load.</param>
    Friend Sub Load(fileName As String)

        Dim root As XmlNode
        Dim startTime As Date = Now

        Try
            Dim document As New XmlDocument()
            document.XmlResolver = Nothing
            document.LoadXml(File.ReadAllText(fileName))

            root = document.SelectSingleNode(ResourceStrings.GetString(258082887))
            If (root Is Nothing) Then
                Throw New XmlException(ResourceStrings.GetString(258082931))
            End If

            For Each child As XmlNode In root.ChildNodes
                TraceLog.WriteRecord(child.Name, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Next

            For Each elementName As String In requiredElements
                If (root.SelectNodes(elementName).Count <> 1) Then
                    Throw New XmlException(ResourceStrings.GetString(258083004) + elementName)
                End If
            Next

            IsComplete = CBool(root.SelectSingleNode(ResourceStrings.GetString(258082905)).InnerText)
            SourcePath = root.SelectSingleNode(ResourceStrings.GetString(258083308)).InnerText
            ImagePath = root.SelectSingleNode(ResourceStrings.GetString(258083327)).InnerText
            Source = Nothing
            Image = Nothing
            State = CType(CInt(root.SelectSingleNode(ResourceStrings.GetString(258083266)).InnerText), RunState)
            Mode = CType(CInt(root.SelectSingleNode(ResourceStrings.GetString(258083287)).InnerText), LaunchMode)
            Protection = CType(CInt(root.SelectSingleNode(ResourceStrings.GetString(258083314)).InnerText), SecureLevel)
            Model = root.SelectSingleNode(ResourceStrings.GetString(258082847)).InnerText
            Digest = AppIcons.ParseHex(root.SelectSingleNode(ResourceStrings.GetString(258082860)).InnerText)
            TotalBytes = CLng(root.SelectSingleNode(ResourceStrings.GetString(258082874)).InnerText)

            For Each partitionNode As XmlNode In root.SelectNodes(ResourceStrings.GetString(258082922))
                Dim partitionIndex As RunState = CType(CInt(partitionNode.Attributes(ResourceStrings.GetString(258102593)).Value), RunState)
                Partitions(partitionIndex) = New PartitionInfo()
                Partitions(partitionIndex).ReadXml(partitionNode.SelectSingleNode(ResourceStrings.GetString(258100178)))
            Next

            For Each targetNode As XmlNode In root.SelectNodes(ResourceStrings.GetString(258102606))
                Targets.Add(CopyTargets.FromXml(targetNode))
            Next

        Finally
            TraceLog.WriteRecord(ResourceStrings.GetString(258083067), Now.Subtract(startTime).TotalMilliseconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Describe the byte ranges of a partition.
    ''' </summary>
    ''' <param name="partition">Partition to describe.</param>
    ''' <returns>One line per range with its offsets in bytes and sectors.</returns>
    Friend Function FormatExtents(partition As PartitionInfo) As String

        Dim text As String
        Dim ranges As List(Of ByteRange)

        If (partition.GetRangeCount() = 0) Then
            Return ResourceStrings.GetString(258083609)
        End If

        text = ResourceStrings.GetString(258083629) + Environment.NewLine
        ranges = partition.GetRanges()

        For Each range As ByteRange In ranges
            text = text + CStr(range.GetOffset()) + ResourceStrings.GetString(258109905) + CStr(range.GetLength()) + ResourceStrings.GetString(258109905) + CStr(range.GetOffset() \ 512L) + ResourceStrings.GetString(258109905) + CStr(range.GetLength() \ 512L) + Environment.NewLine
        Next

        Return text

    End Function

    ''' <summary>
    ''' Build the text of the report.
    ''' </summary>
    ''' <returns>Report text.</returns>
    Friend Function BuildReport() As String

        Dim report As String = String.Empty

        report = report + ResourceStrings.GetString(258083673) + Title + Environment.NewLine + Environment.NewLine
        report = report + ResourceStrings.GetString(258113526) + Source.GetDescription() + Environment.NewLine
        report = report + ResourceStrings.GetString(258111762) + Image.GetDescription() + Environment.NewLine

        report += ResourceStrings.GetString(258083689)
        If (IsComplete) Then
            report += ResourceStrings.GetString(258083702)
        Else
            report += ResourceStrings.GetString(258083719)
        End If
        report += Environment.NewLine

        Select Case Mode
            Case LaunchMode.Direct
                report = report + ResourceStrings.GetString(258083733) + Environment.NewLine
            Case LaunchMode.Buffered
                report = report + ResourceStrings.GetString(258083761) + Environment.NewLine
        End Select

        Dim partition As PartitionInfo

        If (IsComplete) Then
            For Each target As CopyTarget In Targets
                report = report + target.GetName() + ResourceStrings.GetString(258083817) + BitConverter.ToString(target.GetHash()).Replace(ResourceStrings.GetString(258100939), String.Empty) + Environment.NewLine
            Next
        End If

        If (IsComplete) Then
            partition = Partitions(RunState.Unreadable)
            If (partition.GetRangeCount() = 0) Then
                report = report + ResourceStrings.GetString(258083835) + Environment.NewLine
            Else
                report = report + String.Format(ResourceStrings.GetString(258083356), ImageHelpers.FormatBytes(partition.GetTotalSize()), partition.GetRangeCount()) + Environment.NewLine
                report += FormatExtents(partition)
            End If
        End If

        report = report + Environment.NewLine + ResourceStrings.GetString(258083396) + CStr(PlatformInfo.GetBuildNumber()) + ResourceStrings.GetString(258083446)

        Return report

    End Function

    ''' <summary>
    ''' Describe the targets of the session.
    ''' </summary>
    ''' <returns>Description text.</returns>
    Friend Function DescribeTargets() As String

        Dim text As String = String.Empty

        Select Case Mode
            Case LaunchMode.Direct
                text = ResourceStrings.GetString(258083486)
            Case LaunchMode.Buffered
                text = ResourceStrings.GetString(258083498)
            Case Else
                Throw New AppIcons.UnsupportedPlatformException()
        End Select

        If (Targets.Count = 0) Then
            text += ResourceStrings.GetString(258083506)
        Else
            For Each target As CopyTarget In Targets
                text = text + target.GetName() + ResourceStrings.GetString(258099089)
            Next

            text = text.TrimEnd(New Char() {" "c, ","c}) + " "

            If (Targets.Count = 1) Then
                text += ResourceStrings.GetString(258083521)
            Else
                text += ResourceStrings.GetString(258083556)
            End If
        End If

        Return text

    End Function

End Class
