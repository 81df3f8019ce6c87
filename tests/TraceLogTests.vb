Public Class TraceLogTests
    <Fact>
    Public Sub FormatBytesStepsBy1024()
        Assert.Equal("1023 bytes", ImageHelpers.FormatBytes(1023))
        Assert.Equal("1.5 KB", ImageHelpers.FormatBytes(1536))
        Assert.Equal("5 MB", ImageHelpers.FormatBytes(5L * 1048576))
        Assert.Equal("3 GB", ImageHelpers.FormatBytes(3L * 1073741824))
        Assert.Equal("2048 TB", ImageHelpers.FormatBytes(2048L * 1099511627776))
    End Sub

    <Fact>
    Public Sub SendReportPostsTheGuiLog()
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim address As String = "http://127.0.0.1:" & CType(probe.LocalEndpoint, Net.IPEndPoint).Port & "/"
        probe.Stop()
        Using listener As New Net.HttpListener()
            listener.Prefixes.Add(address)
            listener.Start()
            SettingsModule.GetSettings().ErrorReportAddress = address
            Dim received As Threading.Tasks.Task(Of String) = Threading.Tasks.Task.Run(
                Function()
                    Dim context As Net.HttpListenerContext = listener.GetContext()
                    Dim body As String = New StreamReader(context.Request.InputStream).ReadToEnd()
                    context.Response.Close()
                    Return body
                End Function)

            TraceLog.Log("last line before the report {0}", 42, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            TraceLog.SendReport()

            Assert.True(received.Wait(10000))
            Assert.Contains("last line before the report 42", received.Result)
        End Using
    End Sub
End Class
