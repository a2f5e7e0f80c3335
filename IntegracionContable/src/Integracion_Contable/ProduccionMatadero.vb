Namespace Integracion_Contable
''' <summary>Integración de la producción de matadero en asientos.</summary>
Public Class ProduccionMatadero
    Inherits frmIntegracionContable

    Public Sub New()
        Modulo = "Producción de Matadero"
        Tipos = New String() {"Movimiento", "Diario", "Mensual"}
        Name = "ProduccionMatadero"
        Text = "Integración Contable - Producción de Matadero"
    End Sub

    Protected Overrides Function Verificar() As Boolean
        ' Checks for products with no merchandise account under the same M.FECHAPRODUCCION
        ' condition that Integrar passes on, so the warning covers the movements Integrar
        ' receives.
        Return Verifica(VerificaCuentasContables.VerificaCuentaMercaderiaProductosProduccionMatadero(EmpCodigo, Condicion("M.FECHAPRODUCCION")), "Productos", "Estos Productos no poseen una Cuenta de Mercaderia asignada, y sus movimientos no se incluiran en este proceso...")
    End Function

    Protected Overrides Function Integrar() As String
        ' Val reads the leading number of the text in TextBox5.Tag and gives 0 when there is none.
        ' Tipo is passed on unchanged.
        Return welriTix.ProduccionMatadero(EmpCodigo, UsuCodigo, CodModulo, CANDECIMALESIMPORTE, codMonedaPrincipal, SucCodigo, Val(TextBox5.Tag), Condicion("M.FECHAPRODUCCION"), Tipo)
    End Function

End Class
End Namespace
