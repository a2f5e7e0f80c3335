''' <summary>
''' Aviso emergente de la ventana: un recuadro con título y mensaje. Poner WinPopupAutoShow en True
''' lo muestra; con WinPopupAutoHide se oculta solo a los pocos segundos, y con WinPopupGosth se
''' va desvaneciendo (se encoge) a un paso cada WinPopupGosthSpeed milisegundos.
''' </summary>
Public Class WinPopup
    Inherits UserControl

    Private WithEvents lblTitulo As New Label
    Private WithEvents lblMensaje As New Label
    Private WithEvents tmrOcultar As New System.Windows.Forms.Timer
    Private autoHide, autoShow, gosth As Boolean
    ''' <summary>
    ''' This is the default time in milliseconds between shrink steps. It applies only while the
    ''' popup is fading.
    ''' </summary>
    Private gosthSpeed As Integer = 25
    ''' <summary>
    ''' altoOriginal saves the height when shrinking starts, so the popup can be restored to full
    ''' size afterwards.
    ''' </summary>
    Private altoOriginal As Integer
    ''' <summary>
    ''' desvaneciendo is True while shrinking. During that time the timer ticks every gosthSpeed
    ''' milliseconds instead of every 4000.
    ''' </summary>
    Private desvaneciendo As Boolean

    Public Sub New()
        lblTitulo.Dock = DockStyle.Top
        lblTitulo.Height = 20
        lblTitulo.Font = New Font(Font, FontStyle.Bold)
        lblMensaje.Dock = DockStyle.Fill
        lblMensaje.TextAlign = ContentAlignment.MiddleCenter
        Controls.Add(lblMensaje)
        Controls.Add(lblTitulo)
        BorderStyle = BorderStyle.FixedSingle
        tmrOcultar.Interval = 4000
    End Sub

    Public Property WinPopupTitulo() As String
        Get
            Return lblTitulo.Text
        End Get
        Set(ByVal value As String)
            lblTitulo.Text = value
        End Set
    End Property

    Public Property WinPopupMensaje() As String
        Get
            Return lblMensaje.Text
        End Get
        Set(ByVal value As String)
            lblMensaje.Text = value
        End Set
    End Property

    Public Property WinPopupAutoHide() As Boolean
        Get
            Return autoHide
        End Get
        Set(ByVal value As Boolean)
            autoHide = value
        End Set
    End Property

    ''' <summary>En True muestra el aviso (y arranca su ocultamiento si WinPopupAutoHide).</summary>
    Public Property WinPopupAutoShow() As Boolean
        Get
            Return autoShow
        End Get
        Set(ByVal value As Boolean)
            autoShow = value
            If value Then Mostrar()
        End Set
    End Property

    Public Property WinPopupGosth() As Boolean
        Get
            Return gosth
        End Get
        Set(ByVal value As Boolean)
            gosth = value
        End Set
    End Property

    Public Property WinPopupGosthSpeed() As Integer
        Get
            Return gosthSpeed
        End Get
        Set(ByVal value As Integer)
            ' The value is clamped to at least 1, because a Timer interval must be greater than
            ' zero.
            gosthSpeed = Math.Max(1, value)
        End Set
    End Property

    Private Sub Mostrar()
        tmrOcultar.Stop()
        ' If the popup is shown again in the middle of a fade, its saved height is restored first.
        If desvaneciendo Then Height = altoOriginal
        desvaneciendo = False
        tmrOcultar.Interval = 4000
        Visible = True
        BringToFront()
        If autoHide Then tmrOcultar.Start()
    End Sub

    ''' <summary>
    ''' Without gosth, the first tick hides the popup after 4 seconds. With gosth, that first tick
    ''' only switches into shrinking mode. Each later tick moves Top down 5 pixels and cuts Height
    ''' by 5, so the bottom edge stays fixed. A height of 60 takes 10 steps to reach 10. At that
    ''' point the popup is hidden and its Top and Height are restored for the next show.
    ''' </summary>
    Private Sub tmrOcultar_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrOcultar.Tick
        If Not gosth Then
            tmrOcultar.Stop()
            Visible = False
        ElseIf Not desvaneciendo Then
            desvaneciendo = True
            altoOriginal = Height
            tmrOcultar.Interval = gosthSpeed
        ElseIf Height > 10 Then
            Top += 5
            Height -= 5
        Else
            tmrOcultar.Stop()
            Visible = False
            Top -= altoOriginal - Height
            Height = altoOriginal
            desvaneciendo = False
        End If
    End Sub

End Class
