''' <summary>
''' Runs the copier on temporary files and checks the image, the extra copies and their hashes, the
''' map of unreadable ranges, a session saved and loaded back, and the merging and splitting of
''' ranges. Each copy test puts a job in the shared ImageCopier._currentJob and calls
''' ImageCopier.CopyImage on the test thread. The job's state can therefore be read straight after
''' the call, with no thread to wait for.
''' </summary>
Public Class CopyTests
    <Fact>
    Public Sub DirectCopyWritesImageAndTargetWithItsHash()
        ' 3146728 bytes, which is not a multiple of 512, so the source ends partway through a
        ' block.
        Dim source As String = RandomFile("direct.src", 3 * 1048576 + 1000)
        Dim image As String = TempPath("direct.img")
        Dim target As String = TempPath("direct.copy")
        ImageCopier._currentJob = NewJob(source, image, SystemReport.LaunchMode.Direct, target)

        ImageCopier.CopyImage()

        Dim job As SystemReport = ImageCopier._currentJob
        Assert.True(job.IsComplete)
        Assert.Equal(File.ReadAllBytes(source), File.ReadAllBytes(image))
        Assert.Equal(File.ReadAllBytes(source), File.ReadAllBytes(target))
        Assert.Equal(Md5(source), job.Targets(0).GetHash())
        Assert.Equal(0, job.Partitions(SystemReport.RunState.Unreadable).GetRangeCount())

        ' /dev/full opens but fails every write for lack of space, so the target write fails. In
        ' both modes the job must then stay incomplete. Close releases the file and lets a failing
        ' close pass.
        For Each mode As SystemReport.LaunchMode In {SystemReport.LaunchMode.Direct, SystemReport.LaunchMode.Buffered}
            ImageCopier._currentJob = NewJob(RandomFile("full.src", 1048576 + 700), TempPath("full.img"), mode, "/dev/full")
            ImageCopier.CopyImage()
            Assert.False(ImageCopier._currentJob.IsComplete)
            ImageCopier._currentJob.Targets(0).Close()
        Next
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub CopyMapsTheTailThatCannotBeRead(ByVal buffered As Boolean)
        ' length is 1058716 and cut is 1053696, so the last 5020 bytes of the source disappear.
        Dim length As Integer = 1048576 + 20 * 512 - 100
        Dim source As String = RandomFile("short.src", length)
        Dim image As String = TempPath("short.img")
        Dim target As String = TempPath("short.copy")
        Dim cut As Integer = 1048576 + 10 * 512
        ImageCopier._currentJob = NewJob(source, image, If(buffered, SystemReport.LaunchMode.Buffered, SystemReport.LaunchMode.Direct), target)
        ' The source is cut only after the job is built. The job still expects the old length,
        ' reads past cut come up short, and TryRead answers False and leaves zeros for them.
        Using file As New FileStream(source, FileMode.Open, FileAccess.Write, FileShare.ReadWrite)
            file.SetLength(cut)
        End Using

        ImageCopier.CopyImage()

        Dim job As SystemReport = ImageCopier._currentJob
        Dim unreadable As List(Of ByteRange) = job.Partitions(SystemReport.RunState.Unreadable).GetRanges()
        ' In either mode exactly one unreadable range must remain: offset 1053696, length 5020.
        Assert.Equal(1, unreadable.Count)
        Assert.Equal(CLng(cut), unreadable(0).GetOffset())
        Assert.Equal(CLng(length - cut), unreadable(0).GetLength())
        ' The source's bytes up to cut, then zeros, which both the image and the target must hold.
        Dim expected As Byte() = New Byte(length - 1) {}
        Array.Copy(File.ReadAllBytes(source), expected, cut)
        Assert.Equal(expected, File.ReadAllBytes(image))
        Assert.Equal(expected, File.ReadAllBytes(target))
    End Sub

    <Fact>
    Public Sub SaveAndLoadKeepTheSession()
        Dim source As String = RandomFile("session.src", 4096)
        Dim image As String = TempPath("session.img")
        Dim job As SystemReport = NewJob(source, image, SystemReport.LaunchMode.Buffered, TempPath("session.copy"))
        ' Against the 4096-byte source, this removal explains the 3584 bytes expected after
        ' loading.
        job.Partitions(0).RemoveRange(0, 512)
        job.Partitions(1).AddRange(512, 1024)
        job.Partitions(3).AddRange(3072, 512)
        job.State = SystemReport.RunState.RetryPass
        job.TotalBytes = 2048
        ' Finish sets the hash, so Save writes a non-empty Hash attribute. Loading must parse it
        ' back to the same bytes.
        job.Targets(0).Write(New Byte() {1, 2, 3}, 0, 3)
        job.Targets(0).Finish()
        job.Save(image & ".xml")

        Dim loaded As New SystemReport()
        loaded.Load(image & ".xml")

        Assert.Equal(source, loaded.SourcePath)
        Assert.Equal(image, loaded.ImagePath)
        Assert.Equal(SystemReport.RunState.RetryPass, loaded.State)
        Assert.Equal(SystemReport.LaunchMode.Buffered, loaded.Mode)
        Assert.Equal(2048L, loaded.TotalBytes)
        Assert.Null(loaded.Digest)
        Assert.Equal(3584L, loaded.Partitions(0).GetTotalSize())
        Assert.Equal(512L, loaded.Partitions(1).GetRanges()(0).GetOffset())
        Assert.Equal(1024L, loaded.Partitions(1).GetTotalSize())
        Assert.Equal(3072L, loaded.Partitions(3).GetRanges()(0).GetOffset())
        Assert.Equal(job.Targets(0).GetName(), loaded.Targets(0).GetName())
        Assert.Equal(job.Targets(0).GetHash(), loaded.Targets(0).GetHash())
    End Sub

    <Fact>
    Public Sub ResumedTargetHashCoversWhatItHolds()
        Dim file As String = TempPath("resume.copy")
        ' The resuming constructor hashes the two existing bytes before it appends, so the
        ' finished hash covers {1,2,3} and equals the file's MD5.
        IO.File.WriteAllBytes(file, New Byte() {1, 2})
        Dim target As New CopyTarget(file, Nothing)
        target.Write(New Byte() {3}, 0, 1)
        target.Finish()
        Assert.Equal(New Byte() {1, 2, 3}, IO.File.ReadAllBytes(file))
        Assert.Equal(Md5(file), target.GetHash())
    End Sub

    <Fact>
    Public Sub PartitionInfoMergesAndSplits()
        Dim partition As New PartitionInfo()
        partition.AddRange(100, 50)
        partition.AddRange(200, 50)
        ' (150,50) touches both [100,150) and [200,250), so all three merge into [100,250): one
        ' range of 150 bytes.
        partition.AddRange(150, 50)
        Assert.Equal(1, partition.GetRangeCount())
        Assert.Equal(150L, partition.GetTotalSize())

        partition.RemoveRange(120, 10)
        Dim ranges As List(Of ByteRange) = partition.GetRanges()
        Assert.Equal({100L, 130L}, ranges.Select(Function(range) range.GetOffset()))
        Assert.Equal({20L, 120L}, ranges.Select(Function(range) range.GetLength()))

        ' This removes [100,120) whole and trims [130,250) to [135,250). The next call trims it to
        ' [135,240), which is 105 bytes.
        partition.RemoveRange(90, 45)
        partition.RemoveRange(240, 100)
        Assert.Equal(1, partition.GetRangeCount())
        Assert.Equal(135L, partition.GetRanges()(0).GetOffset())
        Assert.Equal(105L, partition.GetTotalSize())

        ' ranges was read before this add and is a copy, so it still holds two entries.
        partition.AddRange(50, 10)
        Assert.Equal(50L, partition.GetRanges()(0).GetOffset())
        Assert.Equal(2, ranges.Count)
    End Sub
End Class
