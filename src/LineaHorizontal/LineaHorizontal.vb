Namespace LineaHorizontal
''' <summary>
''' A one-pixel line in ForeColor across the middle of the control.
''' </summary>
Public Class LineaHorizontal
    Inherits Control

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using lapiz As New Pen(ForeColor)
            e.Graphics.DrawLine(lapiz, 0, Height \ 2, Width, Height \ 2)
        End Using
    End Sub
End Class
End Namespace
