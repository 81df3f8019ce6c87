''' <summary>
''' A label and a progress bar. A change of the progress, from 0 to 100, raises ProgressChanged.
''' </summary>
Friend NotInheritable Class ProgressPanel
    Inherits UserControl

    Friend Event ProgressChanged As EventHandler

    Private ReadOnly _label As New Label() With {.Dock = DockStyle.Fill}
    Private ReadOnly _bar As New ProgressBar() With {.Dock = DockStyle.Bottom}

    Public Sub New()
        Controls.Add(_label)
        Controls.Add(_bar)
    End Sub

    Friend Sub SetText(ByVal text As String)
        _label.Text = text
    End Sub

    Friend Property Progress As Integer
        Get
            Return _bar.Value
        End Get
        Set(ByVal value As Integer)
            If value <> _bar.Value Then
                _bar.Value = value
                RaiseEvent ProgressChanged(Me, EventArgs.Empty)
            End If
        End Set
    End Property
End Class
