''' <summary>
''' Cuadro de texto para importes y cotizaciones: muestra el número con separador de miles y los
''' decimales de la empresa, según la cultura del programa (es-PY: "1.234,50").
''' </summary>
Public Class TxtMoneda
    Inherits TextBox

    Private decimales As Integer
    Private valorBase As String = "0"

    Public Sub New()
        TextAlign = HorizontalAlignment.Right
    End Sub

    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        Me.New()
        If container IsNot Nothing Then container.Add(Me)
    End Sub

    ''' <summary>Cantidad de decimales que se muestran.</summary>
    Public Property TxtMonedaDecimales() As Integer
        Get
            Return decimales
        End Get
        Set(ByVal value As Integer)
            decimales = Math.Max(0, value)
        End Set
    End Property

    ''' <summary>El valor que toma el cuadro cuando queda vacío.</summary>
    Public Property TxtMonedaBase() As String
        Get
            Return valorBase
        End Get
        Set(ByVal value As String)
            valorBase = value
        End Set
    End Property

    ''' <summary>Carga un valor (número, o texto como lo devuelve la base) y lo muestra con formato.</summary>
    Public Sub TextoSQL(ByVal valor As Object)
        Dim numero As Double
        If valor Is Nothing OrElse IsDBNull(valor) OrElse Trim(CStr(valor)) = "" Then valor = valorBase
        If TypeOf valor Is String Then
            If Not Double.TryParse(CStr(valor), Globalization.NumberStyles.Number, Globalization.CultureInfo.CurrentCulture, numero) Then numero = 0
        Else
            numero = CDbl(valor)
        End If
        Text = numero.ToString("N" & decimales, Globalization.CultureInfo.CurrentCulture)
    End Sub

    Protected Overrides Sub OnValidating(ByVal e As System.ComponentModel.CancelEventArgs)
        TextoSQL(Text)
        MyBase.OnValidating(e)
    End Sub

End Class
