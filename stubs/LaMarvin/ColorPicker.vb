' Stand-in for LaMarvin.Windows.Forms.ColorPicker: a small colour swatch; a click opens the colour
' dialog and a new choice, the known colour nearest to it, raises ColorChanged.

''' <summary>Stand-in: colour swatch with Color, TextDisplayed and ColorChanged.</summary>
Public Class ColorPicker
    Inherits System.Windows.Forms.Control

    Private colorElegido As Color = SystemColors.Control
    Private mostrarTexto As Boolean = True

    Public Event ColorChanged As EventHandler

    Public Property Color() As Color
        Get
            Return colorElegido
        End Get
        Set(ByVal value As Color)
            If value = colorElegido Then Exit Property
            colorElegido = value
            Invalidate()
            RaiseEvent ColorChanged(Me, EventArgs.Empty)
        End Set
    End Property

    ''' <summary>Si se escribe el nombre del color junto a la muestra.</summary>
    Public Property TextDisplayed() As Boolean
        Get
            Return mostrarTexto
        End Get
        Set(ByVal value As Boolean)
            mostrarTexto = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Using pincel As New SolidBrush(colorElegido)
            e.Graphics.FillRectangle(pincel, 0, 0, Width - 1, Height - 1)
        End Using
        e.Graphics.DrawRectangle(Pens.Black, 0, 0, Width - 1, Height - 1)
        If mostrarTexto Then
            Using pincel As New SolidBrush(ForeColor)
                e.Graphics.DrawString(colorElegido.Name, Font, pincel, Height + 2, 0)
            End Using
        End If
    End Sub

    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        MyBase.OnClick(e)
        Using dialogo As New System.Windows.Forms.ColorDialog
            dialogo.Color = colorElegido
            If dialogo.ShowDialog() = System.Windows.Forms.DialogResult.OK Then Color = Nombrado(dialogo.Color)
        End Using
    End Sub

    ''' <summary>The known colour nearest to the one chosen: the screens keep Color.Name and read it back with Color.FromName.</summary>
    Private Shared Function Nombrado(ByVal elegido As Color) As Color
        Return [Enum].GetValues(GetType(KnownColor)).Cast(Of KnownColor).Select(AddressOf Color.FromKnownColor) _
            .Where(Function(c) Not c.IsSystemColor AndAlso c.A = 255) _
            .OrderBy(Function(c) (CInt(c.R) - elegido.R) ^ 2 + (CInt(c.G) - elegido.G) ^ 2 + (CInt(c.B) - elegido.B) ^ 2).First()
    End Function

End Class
