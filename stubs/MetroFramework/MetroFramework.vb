' Stand-in for the MetroFramework WinForms toolkit: the form, link and label that the second version
' of the main window (MDIIntegracion2) is built on, as plain WinForms controls with the properties
' its designer sets.

Public Enum MetroLinkSize
    Small
    Medium
    Tall
End Enum

Public Enum MetroLinkWeight
    Light
    Regular
    Bold
End Enum

Namespace Forms
    ''' <summary>Stand-in: a plain Form. It keeps the system title bar, so DisplayHeader only records whether the form's own header is wanted.</summary>
    Public Class MetroForm
        Inherits Form

        Public Property DisplayHeader() As Boolean = True
    End Class
End Namespace

Namespace Controls
    ''' <summary>Stand-in: a LinkLabel whose text size and weight follow FontSize and FontWeight.</summary>
    Public Class MetroLink
        Inherits LinkLabel

        Private tamano As MetroLinkSize = MetroLinkSize.Small
        Private peso As MetroLinkWeight = MetroLinkWeight.Bold
        Private colorPropio As Boolean

        Public Property FontSize() As MetroLinkSize
            Get
                Return tamano
            End Get
            Set(ByVal value As MetroLinkSize)
                tamano = value
                Fuente()
            End Set
        End Property

        Public Property FontWeight() As MetroLinkWeight
            Get
                Return peso
            End Get
            Set(ByVal value As MetroLinkWeight)
                peso = value
                Fuente()
            End Set
        End Property

        ''' <summary>Whether the link takes the focus (tab stop) when clicked or tabbed to.</summary>
        Public Property UseSelectable() As Boolean
            Get
                Return GetStyle(ControlStyles.Selectable)
            End Get
            Set(ByVal value As Boolean)
                SetStyle(ControlStyles.Selectable, value)
                TabStop = value
            End Set
        End Property

        ''' <summary>A plain control always paints its BackColor; the flag is kept as set.</summary>
        Public Property UseCustomBackColor() As Boolean

        ''' <summary>When set, the link is drawn in its ForeColor instead of the usual link colour.</summary>
        Public Property UseCustomForeColor() As Boolean
            Get
                Return colorPropio
            End Get
            Set(ByVal value As Boolean)
                colorPropio = value
                If value Then LinkColor = ForeColor
            End Set
        End Property

        Protected Overrides Sub OnForeColorChanged(ByVal e As EventArgs)
            MyBase.OnForeColorChanged(e)
            If colorPropio Then LinkColor = ForeColor
        End Sub

        Private Sub Fuente()
            Dim puntos() As Single = {9.0F, 11.0F, 14.0F}
            Dim estilos() As FontStyle = {FontStyle.Regular, FontStyle.Regular, FontStyle.Bold}
            Font = New Font(Font.FontFamily, puntos(tamano), estilos(peso))
        End Sub
    End Class

    ''' <summary>Stand-in: a plain Label.</summary>
    Public Class MetroLabel
        Inherits Label
    End Class
End Namespace
