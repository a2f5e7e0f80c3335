''' <summary>Etiqueta de la barra de la ventana principal, con un borde del color BorderColor (sin borde si es Empty).</summary>
Public Class CustomControl1
    Inherits Label

    Private colorBorde As Color = Color.Empty

    Public Property BorderColor() As Color
        Get
            Return colorBorde
        End Get
        Set(ByVal value As Color)
            colorBorde = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        If colorBorde <> Color.Empty Then
            Using lapiz As New Pen(colorBorde)
                e.Graphics.DrawRectangle(lapiz, 0, 0, Width - 1, Height - 1)
            End Using
        End If
    End Sub

End Class
