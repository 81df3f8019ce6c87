Public Class HelperTests
    <Fact>
    Public Sub PageCacheReadsAcrossPagesAndWritesToTheStore()
        Dim file As String = RandomFile("cache.img", 1048576 + 4096)
        Dim data As Byte() = IO.File.ReadAllBytes(file)
        Dim cache As New PageCache(New BlockStore(file, 0))
        Dim buffer As Byte() = Enumerable.Repeat(CByte(255), 4000).ToArray()

        cache.ReadBlock(1048576 - 1000, buffer, 3000, 10)
        Assert.Equal(data.Skip(1048576 - 1000).Take(3000), buffer.Skip(10).Take(3000))

        cache.ReadBlock(1048576 + 4000, buffer, 200, 0)
        Assert.Equal(data.Skip(1048576 + 4000), buffer.Take(96))
        Assert.Equal(New Byte(103) {}, buffer.Skip(96).Take(104))

        cache.WriteBlock(1000, New Byte() {1, 2, 3}, 3, 0)
        cache.CloseStore()
        Assert.Equal(New Byte() {1, 2, 3}, IO.File.ReadAllBytes(file).Skip(1000).Take(3))
    End Sub

    <Fact>
    Public Sub PoolsHandBackWhatWasReleased()
        Dim objects As New ObjectPool(Of List(Of Integer))(2)
        Dim item As New List(Of Integer)
        objects.Release(item, 0)
        Assert.Equal(1, objects.GetCount())
        Assert.Same(item, objects.Rent(0))
        Assert.NotSame(item, objects.Rent(0))

        Dim arrays As New ArrayPool(Of Byte)(2)
        Dim buffer As Byte() = {1, 2, 3, 4}
        arrays.Return(buffer, 0)
        Dim rented As Byte() = arrays.Rent(4, 0)
        Assert.Same(buffer, rented)
        Assert.Equal(New Byte(3) {}, rented)
        Assert.NotSame(buffer, arrays.Rent(4, 0))
    End Sub

    <Fact>
    Public Sub DigestLoadsAsItWasSaved()
        Dim image As String = TempPath("digest.img")
        Dim job As SystemReport = NewJob(RandomFile("digest.src", 512), image, SystemReport.LaunchMode.Direct)
        job.Digest = New Byte() {0, &HAB, &HFF}
        job.Save(image & ".xml")

        Dim loaded As New SystemReport()
        loaded.Load(image & ".xml")
        Assert.Equal(job.Digest, loaded.Digest)
        Assert.Null(AppIcons.ParseHex(String.Empty))
    End Sub

    <Fact>
    Public Sub ProgressDialogAcceptsOnceProgressIsComplete()
        Using dialog As New ProgressDialog()
            dialog.InfoPanel.Progress = 50
            Assert.False(dialog.AcceptDialogButton.Enabled)
            dialog.InfoPanel.Progress = 100
            Assert.True(dialog.AcceptDialogButton.Enabled)
        End Using
    End Sub
End Class
