Namespace LineaVertical
''' <summary>
''' A one-pixel line in ForeColor down the middle of the control.
''' </summary>
Public Class LineaVertical
    Inherits Control

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using lapiz As New Pen(ForeColor)
            e.Graphics.DrawLine(lapiz, Width \ 2, 0, Width \ 2, Height)
        End Using
    End Sub
End Class
End Namespace
