''' <summary>
''' A double buffered table layout panel to reduce background flickering.
''' </summary>
Public NotInheritable Class DoubleBufferedTablePanel
    Inherits TableLayoutPanel

    Public Sub New()
        ' With all three styles set, the background is not erased separately and painting goes
        ' through an offscreen buffer.
        Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
    End Sub
End Class

''' <summary>
''' A picture box control setting the focus on a mouse click.
''' </summary>
Friend NotInheritable Class FocusablePictureBox
    Inherits PictureBox

    Public Sub New()
        ' PictureBox cannot take focus by default. These two settings let it be selected by click
        ' and by Tab.
        Me.SetStyle(ControlStyles.Selectable, True)
        Me.TabStop = True
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        Me.Focus()
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
        ' Reporting arrow keys as input keys makes them reach KeyDown instead of moving focus.
        If keyData = Keys.Up OrElse keyData = Keys.Down Then
            Return True
        ElseIf keyData = Keys.Left OrElse keyData = Keys.Right Then
            Return True
        Else
            Return MyBase.IsInputKey(keyData)
        End If
    End Function

    Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
        Me.Invalidate()     ' show focus rectangle if selector focus was set
        MyBase.OnEnter(e)
    End Sub

    Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
        Me.Invalidate()     ' hide focus rectangle if mouse focus was set in between
        MyBase.OnLeave(e)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Slightly hackish solution to reduce flickering while still drawing the focus rectangle
        MyBase.OnPaint(e)
        If Me.Focused Then
            Dim r As Rectangle = Me.ClientRectangle
            ' Inset by 2 pixels so the rectangle is drawn inside the control's edge.
            r.Inflate(-2, -2)
            ControlPaint.DrawFocusRectangle(e.Graphics, r)
        End If
    End Sub
End Class
