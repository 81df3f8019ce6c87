''' <summary>
''' Entry point that installs trace handlers, shows the main form modally and exits once it closes;
''' a named mutex is created owned.
''' </summary>
Module Program
    Friend MainForm As MainForm = Nothing
    Private InstanceMutex As New Threading.Mutex(True, ResourceStrings.GetString(258083953))

    ' Programmeinstiegspunkt
    <STAThread>
    Public Sub Main()
        TraceLog.InstallHandlers()
        Application.EnableVisualStyles()
        MainForm = New MainForm()
        MainForm.ShowDialog()
        Application.Exit()
    End Sub

End Module
