' Stand-in for the error-report server that TraceLog.SendReport posts the GUI log to. It listens on
' the loopback address of the ErrorReportAddress setting (or the address given after the folder),
' keeps each posted report as a file in the folder it is given and prints one line per report.
Imports System.IO
Imports System.Net

Module ReportServer
    Sub Main(ByVal args As String())
        Dim folder As String = args(0)
        Dim address As String = If(args.Length > 1, args(1), "http://127.0.0.1:8470/")
        Directory.CreateDirectory(folder)
        Dim listener As New HttpListener()
        listener.Prefixes.Add(address)
        listener.Start()
        Console.WriteLine("Listening on {0}, keeping reports in {1}", address, folder)
        Dim count As Integer = 0
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            count += 1
            Dim fileName As String = Path.Combine(folder, String.Format("report-{0:yyyyMMdd-HHmmss}-{1}.txt", Now, count))
            Dim sender As IPEndPoint = context.Request.RemoteEndPoint
            Using output As FileStream = File.Create(fileName)
                context.Request.InputStream.CopyTo(output)
            End Using
            context.Response.Close()
            Console.WriteLine("{0} bytes from {1} kept as {2}", New FileInfo(fileName).Length, sender, fileName)
        Loop
    End Sub
End Module
