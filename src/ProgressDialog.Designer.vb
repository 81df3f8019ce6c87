<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public NotInheritable Class ProgressDialog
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
        Me.ButtonLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.CancelDialogButton = New System.Windows.Forms.Button()
        Me.AcceptDialogButton = New System.Windows.Forms.Button()
        Me.InfoPanel = New ProgressPanel()
        Me.ButtonLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'ButtonLayout
        '
        Me.ButtonLayout.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonLayout.ColumnCount = 2
        Me.ButtonLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.ButtonLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.ButtonLayout.Controls.Add(Me.CancelDialogButton, 1, 0)
        Me.ButtonLayout.Controls.Add(Me.AcceptDialogButton, 0, 0)
        Me.ButtonLayout.Location = New System.Drawing.Point(262, 67)
        Me.ButtonLayout.Name = ResourceStrings.GetString(258102416)
        Me.ButtonLayout.RowCount = 1
        Me.ButtonLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.ButtonLayout.Size = New System.Drawing.Size(173, 34)
        Me.ButtonLayout.TabIndex = 0
        '
        'CancelDialogButton
        '
        Me.CancelDialogButton.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.CancelDialogButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelDialogButton.Location = New System.Drawing.Point(96, 5)
        Me.CancelDialogButton.Name = ResourceStrings.GetString(258102456)
        Me.CancelDialogButton.Size = New System.Drawing.Size(67, 23)
        Me.CancelDialogButton.TabIndex = 1
        Me.CancelDialogButton.Text = ResourceStrings.GetString(258102468)
        '
        'AcceptDialogButton
        '
        Me.AcceptDialogButton.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.AcceptDialogButton.Enabled = False
        Me.AcceptDialogButton.Location = New System.Drawing.Point(9, 5)
        Me.AcceptDialogButton.Name = ResourceStrings.GetString(258102487)
        Me.AcceptDialogButton.Size = New System.Drawing.Size(67, 23)
        Me.AcceptDialogButton.TabIndex = 0
        Me.AcceptDialogButton.Text = ResourceStrings.GetString(258102503)
        '
        'InfoPanel
        '
        Me.InfoPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.InfoPanel.SetText(String.Empty)
        Me.InfoPanel.Location = New System.Drawing.Point(0, 0)
        Me.InfoPanel.Name = ResourceStrings.GetString(258102526)
        Me.InfoPanel.Size = New System.Drawing.Size(435, 66)
        Me.InfoPanel.TabIndex = 1
        '
        'ProgressDialog
        '
        Me.AcceptButton = Me.AcceptDialogButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CancelDialogButton
        Me.ClientSize = New System.Drawing.Size(435, 99)
        Me.Controls.Add(Me.InfoPanel)
        Me.Controls.Add(Me.ButtonLayout)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = ResourceStrings.GetString(258103045)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = ResourceStrings.GetString(258103085)
        Me.ButtonLayout.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ButtonLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents AcceptDialogButton As System.Windows.Forms.Button
    Friend WithEvents CancelDialogButton As System.Windows.Forms.Button
    Friend WithEvents InfoPanel As ProgressPanel
End Class
