Namespace Integracion_Contable
''' <summary>Integración de las órdenes de producción de balanceados en asientos.</summary>
Public Class OrdenProduccionBalanceados
    Inherits frmIntegracionContable

    Public Sub New()
        ' Modulo is the same text that ProcesoIntegracionContable looks up in MODULOS for this
        ' area.
        Modulo = "Orden de Producción de Balanceados"
        Tipos = New String() {"Movimiento", "Diario", "Mensual"}
        ' Madre reads and writes this screen's ElriVo.xml keys (window state and both colors)
        ' under this Name.
        Name = "OrdenProduccionBalanceados"
        Text = "Integración Contable - Orden de Producción de Balanceados"
    End Sub

    Protected Overrides Function Verificar() As Boolean
        ' The check filters on the same OP.FECHAOP condition that Integrar posts with, so it lists
        ' exactly the products whose orders the run would skip.
        Return Verifica(VerificaCuentasContables.VerificaCuentaMercaderiaProductosOrdenProduccion(EmpCodigo, Condicion("OP.FECHAOP")), "Productos", "Estos Productos no poseen una Cuenta de Mercaderia asignada, y sus movimientos no se incluiran en este proceso...")
    End Function

    Protected Overrides Function Integrar() As String
        Return welriTix.OrdenProduccionBalanceados(EmpCodigo, UsuCodigo, CodModulo, CANDECIMALESIMPORTE, codMonedaPrincipal, SucCodigo, Val(TextBox5.Tag), Condicion("OP.FECHAOP"), Tipo)
    End Function

End Class
End Namespace
