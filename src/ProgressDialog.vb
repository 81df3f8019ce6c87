Partial Public NotInheritable Class ProgressDialog
    Inherits Form

    Public Sub New()
        InitializeComponent()
    End Sub
    'form setup
    Private Sub ProgressDialog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'set the icon
        Icon = AppIcons.beh()
    End Sub

    Private Sub AcceptDialogButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AcceptDialogButton.Click
        Dim args(2) As Object
        args(0) = Me
        args(1) = sender
        args(2) = e
        ApplicationHost.bbf().avp(ApplicationHost.bbg(), "", args)
    End Sub

    Private Sub CancelDialogButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelDialogButton.Click
        Dim args(2) As Object
        args(0) = Me
        args(1) = sender
        args(2) = e
        ApplicationHost.bbf().avp(ApplicationHost.bbg(), "", args)
    End Sub

    Private Sub InfoPanel_ProgressChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles InfoPanel.ProgressChanged
        Dim args(2) As Object
        args(0) = Me
        args(1) = sender
        args(2) = e
        ApplicationHost.bbf().avp(ApplicationHost.bbg(), "", args)
    End Sub
End Class
