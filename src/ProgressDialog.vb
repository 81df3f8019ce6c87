' A dialog whose OK button stays disabled until the info panel reports progress of 100 or more. OK
' and Cancel each set the matching DialogResult and close the form, and loading the form sets its
' icon.
Partial Public NotInheritable Class ProgressDialog
    Inherits Form

    Public Sub New()
        InitializeComponent()
    End Sub
    'form setup
    Private Sub ProgressDialog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'set the icon
        Icon = AppIcons.FormIcon()
    End Sub

    Private Sub AcceptDialogButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AcceptDialogButton.Click
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub CancelDialogButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelDialogButton.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub InfoPanel_ProgressChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles InfoPanel.ProgressChanged
        AcceptDialogButton.Enabled = InfoPanel.Progress >= 100
    End Sub
End Class
