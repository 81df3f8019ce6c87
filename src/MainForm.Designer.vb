<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public NotInheritable Class MainForm
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.MainLayout = New DoubleBufferedTablePanel()
        Me.SourceLabel = New System.Windows.Forms.Label()
        Me.SourceTextBox = New System.Windows.Forms.TextBox()
        Me.ImageLabel = New System.Windows.Forms.Label()
        Me.ImageTextBox = New System.Windows.Forms.TextBox()
        Me.TargetLabel = New System.Windows.Forms.Label()
        Me.TargetTextBox = New System.Windows.Forms.TextBox()
        Me.AddTargetButton = New System.Windows.Forms.Button()
        Me.TargetListView = New System.Windows.Forms.ListView()
        Me.BufferedCheckBox = New System.Windows.Forms.CheckBox()
        Me.StartButton = New System.Windows.Forms.Button()
        Me.PauseButton = New System.Windows.Forms.Button()
        Me.ReportTextBox = New System.Windows.Forms.TextBox()
        Me.ProgressTimer = New System.Windows.Forms.Timer(Me.components)
        Me.MainLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'MainLayout
        '
        Me.MainLayout.ColumnCount = 3
        Me.MainLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.AutoSize))
        Me.MainLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.MainLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.AutoSize))
        Me.MainLayout.Controls.Add(Me.SourceLabel, 0, 0)
        Me.MainLayout.Controls.Add(Me.SourceTextBox, 1, 0)
        Me.MainLayout.Controls.Add(Me.ImageLabel, 0, 1)
        Me.MainLayout.Controls.Add(Me.ImageTextBox, 1, 1)
        Me.MainLayout.Controls.Add(Me.TargetLabel, 0, 2)
        Me.MainLayout.Controls.Add(Me.TargetTextBox, 1, 2)
        Me.MainLayout.Controls.Add(Me.AddTargetButton, 2, 2)
        Me.MainLayout.Controls.Add(Me.TargetListView, 0, 3)
        Me.MainLayout.Controls.Add(Me.BufferedCheckBox, 0, 4)
        Me.MainLayout.Controls.Add(Me.StartButton, 1, 4)
        Me.MainLayout.Controls.Add(Me.PauseButton, 2, 4)
        Me.MainLayout.Controls.Add(Me.ReportTextBox, 0, 5)
        Me.MainLayout.SetColumnSpan(Me.TargetListView, 3)
        Me.MainLayout.SetColumnSpan(Me.ReportTextBox, 3)
        Me.MainLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MainLayout.Name = "MainLayout"
        Me.MainLayout.RowCount = 6
        Me.MainLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize))
        Me.MainLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize))
        Me.MainLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize))
        Me.MainLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 30.0!))
        Me.MainLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize))
        Me.MainLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 70.0!))
        '
        'Labels, text boxes and buttons
        '
        Me.SourceLabel.AutoSize = True
        Me.SourceLabel.Text = "Source:"
        Me.SourceTextBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ImageLabel.AutoSize = True
        Me.ImageLabel.Text = "Image:"
        Me.ImageTextBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TargetLabel.AutoSize = True
        Me.TargetLabel.Text = "Target:"
        Me.TargetTextBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AddTargetButton.Text = "Add"
        Me.TargetListView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TargetListView.View = System.Windows.Forms.View.List
        Me.BufferedCheckBox.AutoSize = True
        Me.BufferedCheckBox.Text = "Buffered"
        Me.StartButton.Text = "Start"
        Me.PauseButton.Text = "Pause"
        Me.ReportTextBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ReportTextBox.Multiline = True
        Me.ReportTextBox.ReadOnly = True
        Me.ReportTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both
        '
        'ProgressTimer
        '
        Me.ProgressTimer.Interval = 500
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(560, 420)
        Me.Controls.Add(Me.MainLayout)
        Me.Name = "MainForm"
        Me.Text = "Copy to image"
        Me.MainLayout.ResumeLayout(False)
        Me.MainLayout.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents MainLayout As DoubleBufferedTablePanel
    Friend WithEvents SourceLabel As System.Windows.Forms.Label
    Friend WithEvents SourceTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ImageLabel As System.Windows.Forms.Label
    Friend WithEvents ImageTextBox As System.Windows.Forms.TextBox
    Friend WithEvents TargetLabel As System.Windows.Forms.Label
    Friend WithEvents TargetTextBox As System.Windows.Forms.TextBox
    Friend WithEvents AddTargetButton As System.Windows.Forms.Button
    Friend WithEvents TargetListView As System.Windows.Forms.ListView
    Friend WithEvents BufferedCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents StartButton As System.Windows.Forms.Button
    Friend WithEvents PauseButton As System.Windows.Forms.Button
    Friend WithEvents ReportTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ProgressTimer As System.Windows.Forms.Timer
End Class
