Imports System.Net
Imports System.IO
Imports System.Text

''' <summary>
''' Trace log, exception handling and machine configuration export.
''' </summary>
Friend Module TraceLog

    ''' <summary>
    ''' True if the trace log file is open and writable.
    ''' </summary>
    Friend LogEnabled As Boolean = False

    ''' <summary>
    ''' Stream writer for the trace log file. It's not disposed, flushed or closed after starting up. Don't do it.
    ''' </summary>
    Private ReadOnly traceLogWriter As StreamWriter = Nothing

    ''' <summary>
    ''' Lock access to the trace log writer.
    ''' </summary>
    Private ReadOnly traceLogLock As New ImageHelpers.EmptyState()

    ''' <summary>
    ''' Client used to send the error report.
    ''' </summary>
    Private ReadOnly errorReportClient As New WebClient()

    ''' <summary>
    ''' Time when the trace log was created.
    ''' </summary>
    Private ReadOnly traceLogCreateTime As Date = Now()

    ''' <summary>
    ''' Time when the last trace log line was written.
    ''' </summary>
    Private traceLogLastEventTime As Date = Now()

    ''' <summary>
    ''' Text builder for the gui log. Use a large initial capacity to avoid frequent reallocations.
    ''' </summary>
    Private ReadOnly outputLog As New StringBuilder(131072)

    ''' <summary>
    ''' Thread started once the trace log is set up.
    ''' </summary>
    Private traceLogClearer As New Threading.Thread(AddressOf traceLogClear)

    ''' <summary>
    ''' True if reporting an exception to the server, false if it's not.
    ''' </summary>
    Private reportingException As Boolean = False

    ''' <summary>
    ''' Lock to synchronise access to reportingException.
    ''' </summary>
    Private reportingExceptionLock As New ImageHelpers.EmptyState()

    ''' <summary>
    ''' Number of entries.
    ''' </summary>
    Friend EntryCount As Long

    ''' <summary>
    ''' Set up the trace log by opening the trace log file named on the command line.
    ''' </summary>
    Sub New()

        Dim traceFileName As String = String.Empty

        If (ImageHelpers.TryGetArgument(ResourceStrings.GetString(258109837), traceFileName) = True) Then

            Try
                Dim traceLogStream As New FileStream(traceFileName, FileMode.Create, FileAccess.Write, FileShare.Read)
                traceLogWriter = New StreamWriter(traceLogStream)

                ' Enable AutoFlush
                traceLogWriter.AutoFlush = True

                ' Note that the trace log is open and writing is permitted
                LogEnabled = True

            Catch
                ' Ignore errors opening the log file
            End Try
        End If

        traceLogClearer.Start()

        ' Now export the machine configuration
        Try
            exportMachineInfo()

        Catch ex As Exception
            WriteRecord(ResourceStrings.GetString(258109827), ex.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Add the contents of a listview to the trace log.
    ''' </summary>
    ''' <param name="listView">Listview to log the contents of.</param>
    Friend Sub DumpListView(listView As ListView)

        For Each item As ListViewItem In listView.Items
            Dim texts As New List(Of String)
            For Each subItem As ListViewItem.ListViewSubItem In item.SubItems
                texts.Add(subItem.Text)
            Next
            WriteRecord("{0}", String.Join(", ", texts), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Next

    End Sub

    ''' <summary>
    ''' Write an exception to the trace log.
    ''' </summary>
    ''' <param name="ex">Exception to write out.</param>
    Private Sub LogException(ex As Exception)

        Log("Exception {0}: {1}{2}{3}", ex.GetType().FullName, ex.Message, Environment.NewLine, ex.StackTrace, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        SendReport()

    End Sub

    ''' <summary>
    ''' Catch exceptions for a thread and fail.
    ''' </summary>
    ''' <param name="sender">Unused.</param>
    ''' <param name="e">Exception object.</param>
    Private Sub catchThreadException(sender As Object, e As System.Threading.ThreadExceptionEventArgs)

        ' Log the exception to the trace log
        LogException(e.Exception)

        ' Claim the exception caused the crash
        Environment.FailFast("Caught thread exception.", e.Exception)

    End Sub

    ''' <summary>
    ''' Catch an unhandled exception and fail.
    ''' </summary>
    ''' <param name="sender">Unused.</param>
    ''' <param name="e">Exception object.</param>
    Private Sub catchUnhandledException(sender As Object, e As UnhandledExceptionEventArgs)

        ' Log the exception to the trace log
        LogException(CType(e.ExceptionObject, Exception))

        ' Claim the exception caused the crash
        Environment.FailFast("Caught global exception.", CType(e.ExceptionObject, Exception))

    End Sub

    ''' <summary>
    ''' Hook up the handlers for thread and global exceptions.
    ''' </summary>
    Friend Sub InstallHandlers()

        ' Only turn this mechanism on without a debugger. Allow the exception to be displayed in the debugger
        ' otherwise.
        If (Debugger.IsAttached = False) Then

            ' Enable the handler for errors on threads
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf catchUnhandledException
            AddHandler Application.ThreadException, AddressOf catchThreadException

            ' Make System.Diagnostics.Trace.Assert throw an exception.
            Trace.Listeners.Insert(0, New FailingTraceListener())
        End If

    End Sub

    ''' <summary>
    ''' Write a message to the trace log file.
    ''' </summary>
    ''' <param name="format">Formatting string.</param>
    ''' <param name="arg0">Object to encode.</param>
    ''' <param name="arg1">Object to encode.</param>
    ''' <param name="arg2">Object to encode.</param>
    ''' <param name="arg3">Object to encode.</param>
    ''' <param name="arg4">Object to encode.</param>
    ''' <param name="arg5">Object to encode.</param>
    ''' <param name="arg6">Object to encode.</param>
    ''' <param name="arg7">Object to encode.</param>
    ''' <param name="arg8">Object to encode.</param>
    ''' <param name="arg9">Object to encode.</param>
    Friend Sub WriteRecord(ByVal format As String, ByVal arg0 As Object, ByVal arg1 As Object, ByVal arg2 As Object, ByVal arg3 As Object, ByVal arg4 As Object, ByVal arg5 As Object, ByVal arg6 As Object, ByVal arg7 As Object, ByVal arg8 As Object, ByVal arg9 As Object)

        ' Only ever send anything to the trace log if it is open and writable
        If (LogEnabled = False) Then
            Exit Sub
        End If

        Try

            ' Use a lock to prevent overlapped access if multiple threads call
            ' the log procedure at the same time
            SyncLock traceLogLock

                ' Go directly to the trace file without touching the gui.
                traceLogWriter.WriteLine(translateTraceString(format, arg0, arg1, arg2, arg3, arg4, arg5, arg6, arg7, arg8, arg9))

            End SyncLock

        Catch
            ' Just in case a bad format is passed, ignore all errors.
        End Try

    End Sub

    ''' <summary>
    ''' Write a message to the trace log file with a fixed prefix and without a time stamp.
    ''' </summary>
    ''' <param name="format">Formatting string.</param>
    ''' <param name="arg0">Object to encode.</param>
    ''' <param name="arg1">Object to encode.</param>
    ''' <param name="arg2">Object to encode.</param>
    ''' <param name="arg3">Object to encode.</param>
    ''' <param name="arg4">Object to encode.</param>
    ''' <param name="arg5">Object to encode.</param>
    ''' <param name="arg6">Object to encode.</param>
    ''' <param name="arg7">Object to encode.</param>
    ''' <param name="arg8">Object to encode.</param>
    Friend Sub WriteFormatted(ByVal format As String, ByVal arg0 As Object, ByVal arg1 As Object, ByVal arg2 As Object, ByVal arg3 As Object, ByVal arg4 As Object, ByVal arg5 As Object, ByVal arg6 As Object, ByVal arg7 As Object, ByVal arg8 As Object)

        ' Only ever send anything to the trace log if it is open and writable
        If (LogEnabled = False) Then
            Exit Sub
        End If

        SyncLock traceLogLock
            Try
                traceLogWriter.WriteLine(String.Format("*PtR " + format, arg0, arg1, arg2, arg3, arg4, arg5, arg6, arg7, arg8))
                Return
            Catch
                ' Catch all errors, just in case someone passes a bad format string.
                Return
            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' Started on its own thread once the trace log is set up.
    ''' </summary>
    Private Sub traceLogClear()

        ' A background thread does not keep the process alive after the main window closes.
        Threading.Thread.CurrentThread.IsBackground = True

        ' Once a second, drop the oldest text past the initial capacity of the gui log.
        Dim capacity As Integer = outputLog.Capacity
        Do
            Threading.Thread.Sleep(1000)
            SyncLock outputLog
                If (outputLog.Length > capacity) Then
                    outputLog.Remove(0, outputLog.Length - capacity)
                End If
            End SyncLock
        Loop

    End Sub

    ''' <summary>
    ''' Send the error report.
    ''' </summary>
    Friend Sub SendReport()

        ' One report at a time
        SyncLock reportingExceptionLock
            If (reportingException = True) Then
                Exit Sub
            End If
            reportingException = True
        End SyncLock

        Try
            Dim report As String
            SyncLock outputLog
                report = outputLog.ToString()
            End SyncLock
            errorReportClient.UploadString(My.Settings.ErrorReportAddress, report)

        Catch ex As Exception
            Log("Problem [{0}] when sending the error report", ex.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Finally
            SyncLock reportingExceptionLock
                reportingException = False
            End SyncLock
        End Try

    End Sub

    ''' <summary>
    ''' Pass a message on.
    ''' </summary>
    ''' <param name="message">Message text.</param>
    Private Sub LogMessage(message As String)

        Log("{0}", message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Log a message to the trace log file and to the output log.
    ''' </summary>
    ''' <param name="format">Formatting string.</param>
    ''' <param name="arg0">Object to encode.</param>
    ''' <param name="arg1">Object to encode.</param>
    ''' <param name="arg2">Object to encode.</param>
    ''' <param name="arg3">Object to encode.</param>
    ''' <param name="arg4">Object to encode.</param>
    ''' <param name="arg5">Object to encode.</param>
    ''' <param name="arg6">Object to encode.</param>
    ''' <param name="arg7">Object to encode.</param>
    ''' <param name="arg8">Object to encode.</param>
    ''' <param name="arg9">Object to encode.</param>
    Friend Sub Log(ByVal format As String, ByVal arg0 As Object, ByVal arg1 As Object, ByVal arg2 As Object, ByVal arg3 As Object, ByVal arg4 As Object, ByVal arg5 As Object, ByVal arg6 As Object, ByVal arg7 As Object, ByVal arg8 As Object, ByVal arg9 As Object)

        Dim entry As String = translateTraceString(format, arg0, arg1, arg2, arg3, arg4, arg5, arg6, arg7, arg8, arg9)

        Try
            WriteRecord(format, arg0, arg1, arg2, arg3, arg4, arg5, arg6, arg7, arg8, arg9)
        Catch
            ' Ignore errors
        End Try

        SyncLock outputLog
            outputLog.AppendLine(entry)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Translate a trace log message into a line with a time stamp and thread id.
    ''' </summary>
    ''' <param name="format">Format string.</param>
    ''' <param name="arg0">Object to encode.</param>
    ''' <param name="arg1">Object to encode.</param>
    ''' <param name="arg2">Object to encode.</param>
    ''' <param name="arg3">Object to encode.</param>
    ''' <param name="arg4">Object to encode.</param>
    ''' <param name="arg5">Object to encode.</param>
    ''' <param name="arg6">Object to encode.</param>
    ''' <param name="arg7">Object to encode.</param>
    ''' <param name="arg8">Object to encode.</param>
    ''' <param name="arg9">Object to encode.</param>
    ''' <returns>The formatted line.</returns>
    Private Function translateTraceString(ByVal format As String, ByVal arg0 As Object, ByVal arg1 As Object, ByVal arg2 As Object, ByVal arg3 As Object, ByVal arg4 As Object, ByVal arg5 As Object, ByVal arg6 As Object, ByVal arg7 As Object, ByVal arg8 As Object, ByVal arg9 As Object) As String

        Try

            ' Time since the trace log was created
            Dim elapsed As TimeSpan = Now.Subtract(traceLogCreateTime)

            Dim timeString As String = String.Format("{0:00}:{1:00}:{2:00}:{3:00}.{4:000}: [T:{5:x8}] ", elapsed.Days, elapsed.Hours, elapsed.Minutes, elapsed.Seconds, elapsed.Milliseconds, Threading.Thread.CurrentThread.ManagedThreadId)

            ' Make the message
            Dim logString As String = String.Format(format, arg0, arg1, arg2, arg3, arg4, arg5, arg6, arg7, arg8, arg9)

            Return timeString + logString

        Catch ex As Exception
            Return String.Format("Exception [{0}] when logging trace message [{1}]. Stack trace: {2}", ex.Message, format, ex.StackTrace)
        End Try

    End Function

    ''' <summary>
    ''' Collect the machine information on Windows.
    ''' </summary>
    ''' <param name="machineIdOut">Receives the Windows product ID.</param>
    ''' <param name="cpuCountOut">Receives the processor count.</param>
    ''' <param name="osNameOut">Receives the OS name and service pack.</param>
    ''' <param name="localeOut">Receives the languages and time zone.</param>
    ''' <param name="networkInfoOut">Receives a detected VPN adapter.</param>
    Private Sub getMachineInfo(ByRef machineIdOut As String, ByRef cpuCountOut As String, ByRef osNameOut As String, ByRef localeOut As String, ByRef networkInfoOut As String)

        ' Get the product ID
        Try
            machineIdOut = CStr(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows NT\CurrentVersion", "ProductID", "Error"))

        Catch
            machineIdOut = "Error"
        End Try

        ' Trim the leading or trailing spaces off of the product ID
        machineIdOut = machineIdOut.Trim()

        ' Get the OS full name
        Try
            osNameOut = My.Computer.Info.OSFullName
        Catch
            ' Ignore errors
        End Try

        ' Tack the OS service pack onto the end
        Try
            osNameOut = osNameOut + " " + System.Environment.OSVersion.ServicePack
        Catch
            ' Ignore errors
        End Try

        ' Ask the operating system how many CPUs there are.
        Try
            cpuCountOut = Environment.ProcessorCount.ToString()

        Catch
            ' Ignore errors
        End Try

        ' Get the languages and the time zone
        Try
            Dim cultures As String = Globalization.CultureInfo.CurrentCulture.ThreeLetterWindowsLanguageName + " " + Globalization.CultureInfo.CurrentUICulture.ThreeLetterWindowsLanguageName + " " + Globalization.CultureInfo.InstalledUICulture.ThreeLetterWindowsLanguageName + " " + TimeZone.CurrentTimeZone.StandardName

            Dim inputLanguages As String = " "
            For Each language As InputLanguage In InputLanguage.InstalledInputLanguages
                inputLanguages = inputLanguages + " " + language.Culture.ThreeLetterWindowsLanguageName
            Next

            localeOut = String.Format(ResourceStrings.GetString(258110422), cultures, inputLanguages.Trim())

        Catch
            ' Ignore errors
        End Try

        ' Look for a VPN among the network adapters.
        Try

            ' Create a new management object searcher
            Using mos As New Management.ManagementObjectSearcher("SELECT * FROM Win32_NetworkAdapterConfiguration WHERE IPEnabled = 'TRUE'")

                ' Get the collection of objects through it
                Using moc As Management.ManagementObjectCollection = mos.Get()

                    For Each mo As Management.ManagementBaseObject In moc

                        Try
                            ' Get two parts of information about the NIC
                            Dim caption As String = mo("Caption").ToString()
                            Dim description As String = mo("Description").ToString()

                            ' Do a quick check for a known VPN connection
                            Dim sum As String = (caption + " " + description).ToUpperInvariant()
                            If (sum.Contains("ANYCONNECT") Or sum.Contains("PULSE SECURE") Or sum.Contains("JUNIPER")) Then
                                networkInfoOut = caption + " [VPN] " + description
                            End If

                        Catch
                            ' Ignore errors
                        End Try

                    Next
                End Using
            End Using

        Catch ex As Exception
            WriteRecord("Problem [{0}] when obtaining network card information", ex.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Collect the machine information on Linux.
    ''' </summary>
    ''' <param name="machineIdOut">Receives the CPU model name.</param>
    ''' <param name="cpuCountOut">Receives the processor count.</param>
    ''' <param name="osNameOut">Receives the OS version.</param>
    ''' <param name="localeOut">Set to empty.</param>
    ''' <param name="networkInfoOut">Set to empty.</param>
    Private Sub getMachineInfoLinux(ByRef machineIdOut As String, ByRef cpuCountOut As String, ByRef osNameOut As String, ByRef localeOut As String, ByRef networkInfoOut As String)

        machineIdOut = "Error"

        Try

            ' Find out the model name
            Dim lines As String() = File.ReadAllLines(ResourceStrings.GetString(258110066))

            ' Parse the lines in the file looking for the model name entry
            For Each s As String In lines
                If (s.ToUpperInvariant().Contains("MODEL NAME") = True) Then

                    Dim pos As Integer = s.IndexOf(":")
                    If (pos >= 0) Then
                        machineIdOut = s.Remove(0, pos + 1).Trim()
                    End If
                End If
            Next

        Catch
            ' Ignore errors
        End Try

        osNameOut = System.Environment.OSVersion.VersionString
        localeOut = String.Empty
        networkInfoOut = String.Empty
        cpuCountOut = Environment.ProcessorCount.ToString()

    End Sub

    ''' <summary>
    ''' Write the machine configuration to the trace log.
    ''' </summary>
    Private Sub exportMachineInfo()

        Dim osName As String
        Dim networkInfo As String
        Dim currentPlatform As Platform.PlatformKind

        Dim buildInfo As String = PlatformInfo.GetFirstLookupString() + ResourceStrings.GetString(258105153) + CStr(PlatformInfo.GetBuildNumber()) + ResourceStrings.GetString(258110125)

        ' Start off with the operating system
        osName = ResourceStrings.GetString(258110115)
        Try
            If (System.Environment.Is64BitOperatingSystem = True) Then
                osName = Platform.Current.ToString() & " (amd64)"
            Else
                osName = Platform.Current.ToString() & " (x86)"
            End If

        Catch ex As NotImplementedException
            ' Some runtimes don't implement Is64BitOperatingSystem. Recover from this gracefully.
            Log(ResourceStrings.GetString(258110149), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Try

        Dim osFullName As String = ResourceStrings.GetString(258110165)
        Dim locale As String = ResourceStrings.GetString(258110115)
        Dim machineId As String = String.Empty
        networkInfo = String.Empty
        Dim cpuCount As String = ResourceStrings.GetString(258110199)

        ' Platform specific: execute the correct collection method
        currentPlatform = Platform.Current
        Select Case currentPlatform

            Case Platform.PlatformKind.Windows
                getMachineInfo(machineId, cpuCount, osFullName, locale, networkInfo)

            Case Platform.PlatformKind.Linux
                getMachineInfoLinux(machineId, cpuCount, osFullName, locale, networkInfo)

            Case Else
                Throw New AppIcons.UnsupportedPlatformException()
        End Select

        Try

            Dim machineString As String = buildInfo + String.Format(ResourceStrings.GetString(258112783), osName, machineId.Replace(","c, "_"c), cpuCount, ImageHelpers.FormatBytes(Platform.Memory.GetTotalBytes()), osFullName.Trim().Replace(","c, "_"c), locale.Replace(","c, "_"c))

            Log("Exporting machine configuration to trace log:", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Log(machineString, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            If (LogEnabled = True) Then
                Log("Exporting machine configuration to serial number file.", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
            If (String.IsNullOrEmpty(networkInfo) = False) Then

                ' Only log this information if it can be useful
                Log("Detected a VPN connection: {0}", networkInfo, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If

        Catch
            Log(ResourceStrings.GetString(258112925), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Try

        Trace.Assert(PlatformInfo.GetBuildNumber() > 0, "Invalid CPU Count")

    End Sub

    ''' <summary>
    ''' Write out a byte array as a string.
    ''' </summary>
    ''' <param name="data">Data to write out.</param>
    ''' <returns>Array of bytes as a string.</returns>
    ''' <remarks>This is inherently slow.</remarks>
    Friend Function HexDump(ByVal data() As Byte) As String

        ' Early-out for trace disabled
        If (LogEnabled = False) Then
            Return String.Empty
        End If

        Return HexDump(data, 0, data.Length)

    End Function

    ''' <summary>
    ''' Write out a byte array as a string.
    ''' </summary>
    ''' <param name="data">Data to write out.</param>
    ''' <param name="count">Number of bytes to write.</param>
    ''' <returns>String written.</returns>
    ''' <remarks>This is inherently slow.</remarks>
    Friend Function HexDump(ByVal data() As Byte, ByVal count As Integer) As String

        ' Early-out for trace disabled
        If (LogEnabled = False) Then
            Return String.Empty
        End If

        Return HexDump(data, 0, count)

    End Function

    ''' <summary>
    ''' Write out a byte array as a string.
    ''' </summary>
    ''' <param name="data">Data to write out.</param>
    ''' <param name="start">Offset to start writing from.</param>
    ''' <param name="count">Number of bytes to write.</param>
    ''' <returns>String written.</returns>
    ''' <remarks>This is inherently slow.</remarks>
    Friend Function HexDump(ByVal data() As Byte, ByVal start As Integer, ByVal count As Integer) As String

        ' Early-out for trace disabled
        If (LogEnabled = False) Then
            Return String.Empty
        End If

        Dim resultBuilder As StringBuilder = New StringBuilder(6 * count)

        ' Write in a bit of a prefix to keep this readable
        resultBuilder.Append("fmt: ")

        ' Make the count fit
        count = Math.Min(count, data.Length - start)

        ' Early-out for an empty array
        If (count <= 0) Then
            Return String.Empty
        End If

        ' Align start on a 16-byte boundary
        Dim alignedStart As Integer = CInt(ImageHelpers.RoundDownToMultiple(start, 16L))

        ' Extend count to match
        count = count + (start - alignedStart)
        start = alignedStart

        ' Extend the byte count to the next 16-byte boundary
        Dim byteCount As Integer = count
        If (byteCount Mod 16 <> 0) Then
            byteCount = ((byteCount \ 16) + 1) * 16
        End If

        ' End count, combined with start, provides the end address to write to
        count = start + count

        Dim lineNumber As Integer

        For lineNumber = 0 To byteCount \ 16 - 1

            ' Work out the base address for this line
            Dim baseAddress As Integer = start + lineNumber * 16

            ' Print it out
            resultBuilder.Append(baseAddress.ToString(ResourceStrings.GetString(258105340)))
            resultBuilder.Append(": ")

            ' Write out the first eight bytes
            For j As Integer = 0 To 7

                If (baseAddress + j >= count) Then
                    resultBuilder.Append("   ")
                Else
                    resultBuilder.Append(data(baseAddress + j).ToString(ResourceStrings.GetString(258112954)) + " ")
                End If
            Next

            ' Divider between halves
            resultBuilder.Append(" ")

            ' Write out the last eight bytes
            For j As Integer = 8 To 15
                If (baseAddress + j >= count) Then
                    resultBuilder.Append("   ")
                Else
                    resultBuilder.Append(data(baseAddress + j).ToString(ResourceStrings.GetString(258112954)) + " ")
                End If
            Next

            ' Divider between bytes and text representation
            resultBuilder.Append(" ")

            ' Write out the text representation
            For j As Integer = 0 To 15

                Dim b As Byte = 0

                ' If it's within count, assign its actual value
                If (baseAddress + j < count) Then
                    b = data(baseAddress + j)
                End If

                ' If it's printable, write that directly
                If b > 31 And b < 128 Then
                    resultBuilder.Append(ChrW(b))

                    ' Otherwise write a full stop
                Else
                    resultBuilder.Append("."c)
                End If
            Next

            resultBuilder.Append(ResourceStrings.GetString(258108886))
        Next

        ' All done
        Return resultBuilder.ToString()

    End Function

    ''' <summary>
    ''' Trace listener that turns a failed assertion into an exception.
    ''' </summary>
    Private NotInheritable Class FailingTraceListener
        Inherits TraceListener

        Public Overrides Sub Fail(message As String, detailMessage As String)
            Throw New ApplicationException(String.Format(ResourceStrings.GetString(258109795), message, detailMessage))
        End Sub

        Public Overrides Sub Write(message As String)
        End Sub

        Public Overrides Sub WriteLine(message As String)
        End Sub

    End Class

End Module
