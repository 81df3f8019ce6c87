Imports System.IO
Imports System.Threading

''' <summary>
''' The main window: the source, the image and its extra copies, and the session that copies them.
''' </summary>
Partial Public NotInheritable Class MainForm

    ''' <summary>
    ''' Chunk sizes in bytes and timeouts in milliseconds of the passes, indexed by SystemReport.RunState.
    ''' </summary>
    Friend Shared ReadOnly ChunkSizes As Long() = {1048576L, 65536L, 512L, 0L}
    Friend Shared ReadOnly Timeouts As Integer() = {1000, 3000, 10000, 0}
    Friend Const Retries As Integer = 3

    Private WithEvents Progress As ProgressDialog = Nothing
    Private Copier As Thread = Nothing

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Icon = AppIcons.FormIcon()
    End Sub

    Private Sub AddTargetButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AddTargetButton.Click
        If TargetTextBox.Text <> String.Empty Then
            TargetListView.Items.Add(TargetTextBox.Text)
            TargetTextBox.Clear()
        End If
    End Sub

    Private Sub StartButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles StartButton.Click
        If SourceTextBox.Text = String.Empty OrElse ImageTextBox.Text = String.Empty Then
            MessageBox.Show(Me, "Enter a source and an image path.", Text)
            Exit Sub
        End If

        ' The licence comes before any copy.
        CheckTrialPeriod()
        Select Case GetActivationStatus()
            Case ActivationStatus.TrialVersionTriesRemain
                If MessageBox.Show(Me, String.Format("{0} trial uses remain. Enter a key now?", GetRemainingUses()), Text, MessageBoxButtons.YesNo) = DialogResult.Yes Then
                    EnterKey()
                End If
            Case ActivationStatus.MustEnterKey
                If Not EnterKey() Then
                    Exit Sub
                End If
        End Select

        StartSession()
    End Sub

    ''' <summary>
    ''' Show KeyEntryForm and tell whether a valid key is stored now.
    ''' </summary>
    Private Function EnterKey() As Boolean
        Using form As New KeyEntryForm()
            form.ShowDialog(Me)
        End Using
        Return IsValidKey(ReadStoredKey())
    End Function

    ''' <summary>
    ''' Resume the image's session or start a new one, and copy on a background thread.
    ''' </summary>
    ''' <returns>The copying thread, or Nothing when the session was complete already.</returns>
    Friend Function StartSession() As Thread
        Dim sessionFile As String = ImageTextBox.Text & ".xml"
        Dim job As New SystemReport()
        If File.Exists(sessionFile) Then
            job.Load(sessionFile)
            job.Source = New BlockStore(job.SourcePath)
            job.Image = New BlockStore(job.ImagePath, job.Source.GetLength())
            If job.IsComplete Then
                ReportTextBox.Text = job.BuildReport()
                job.Targets.ForEach(Sub(target) target.Close())
                Return Nothing
            End If
        Else
            job.Source = New BlockStore(SourceTextBox.Text)
            job.Image = New BlockStore(ImageTextBox.Text, job.Source.GetLength())
            For index As Integer = 0 To 3
                job.Partitions(index) = New PartitionInfo()
            Next
            job.Partitions(SystemReport.RunState.FastPass).AddRange(0, job.Source.GetLength())
            job.State = SystemReport.RunState.FastPass
            job.Mode = If(BufferedCheckBox.Checked, SystemReport.LaunchMode.Buffered, SystemReport.LaunchMode.Direct)
            For Each item As ListViewItem In TargetListView.Items
                job.Targets.Add(New CopyTarget(item.Text))
            Next
        End If
        job.ChunkSizes = ChunkSizes
        job.Timeouts = Timeouts
        job.Retries = Retries
        job.Title = Path.GetFileName(ImageTextBox.Text)
        TraceLog.DumpListView(TargetListView)
        ImageCopier._currentJob = job
        ImageCopier._state = ImageCopier.CopyState.Idle

        Copier = New Thread(Sub()
                                ImageCopier.CopyImage()
                                job.Save(sessionFile)
                                job.Targets.ForEach(Sub(target) target.Close())
                                BeginInvoke(New Action(Sub() ShowReport(job)))
                            End Sub)
        Copier.IsBackground = True
        Copier.Start()

        StartButton.Enabled = False
        Progress = New ProgressDialog()
        Progress.Show(Me)
        ProgressTimer.Start()
        Return Copier
    End Function

    Private Sub ShowReport(ByVal job As SystemReport)
        ReportTextBox.Text = job.BuildReport()
        StartButton.Enabled = True
        PauseButton.Text = "Pause"
    End Sub

    Private Sub ProgressTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles ProgressTimer.Tick
        Progress.InfoPanel.SetText(ImageCopier._currentJob.DescribeTargets() & Environment.NewLine & ImageHelpers.GetStatusText())
        If ImageCopier._state = ImageCopier.CopyState.Finished Then
            ProgressTimer.Stop()
            Progress.InfoPanel.Progress = 100
        End If
    End Sub

    ''' <summary>
    ''' Closing the progress dialog before the copy has finished asks for an abort.
    ''' </summary>
    Private Sub Progress_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Progress.FormClosing
        ProgressTimer.Stop()
        If ImageCopier._state <> ImageCopier.CopyState.Finished Then
            ImageCopier._state = ImageCopier.CopyState.AbortRequested
        End If
    End Sub

    ''' <summary>
    ''' Closing the window during a copy asks for an abort, as closing the progress dialog does, and
    ''' waits for the session to be saved.
    ''' </summary>
    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If Copier IsNot Nothing AndAlso Copier.IsAlive Then
            Progress_FormClosing(sender, e)
            Copier.Join()
        End If
    End Sub

    Private Sub PauseButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PauseButton.Click
        Select Case ImageCopier._state
            Case ImageCopier.CopyState.Running
                ImageCopier._state = ImageCopier.CopyState.PauseRequested
                PauseButton.Text = "Resume"
            Case ImageCopier.CopyState.Paused
                ImageCopier._state = ImageCopier.CopyState.Running
                PauseButton.Text = "Pause"
        End Select
    End Sub

End Class
