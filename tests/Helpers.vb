''' <summary>
''' Files and sessions for the tests, set up as MainForm.StartSession sets them up.
''' </summary>
Friend Module Helpers
    Friend Function TempPath(ByVal name As String) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "imager-tests")
        Directory.CreateDirectory(folder)
        Dim file As String = Path.Combine(folder, name)
        IO.File.Delete(file)
        IO.File.Delete(file & ".xml")
        Return file
    End Function

    Friend Function RandomFile(ByVal name As String, ByVal length As Integer) As String
        Dim file As String = TempPath(name)
        Dim data As Byte() = New Byte(length - 1) {}
        Call New Random(length).NextBytes(data)
        IO.File.WriteAllBytes(file, data)
        Return file
    End Function

    Friend Function NewJob(ByVal source As String, ByVal image As String, ByVal mode As SystemReport.LaunchMode, ByVal ParamArray targets As String()) As SystemReport
        Dim job As New SystemReport()
        job.Source = New BlockStore(source)
        job.Image = New BlockStore(image, job.Source.GetLength())
        For index As Integer = 0 To 3
            job.Partitions(index) = New PartitionInfo()
        Next
        job.Partitions(0).AddRange(0, job.Source.GetLength())
        job.State = SystemReport.RunState.FastPass
        job.Mode = mode
        For Each target As String In targets
            job.Targets.Add(New CopyTarget(target))
        Next
        job.ChunkSizes = MainForm.ChunkSizes
        job.Timeouts = MainForm.Timeouts
        job.Retries = MainForm.Retries
        Return job
    End Function

    Friend Function Md5(ByVal file As String) As Byte()
        Using hasher As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
            Return hasher.ComputeHash(IO.File.ReadAllBytes(file))
        End Using
    End Function
End Module
