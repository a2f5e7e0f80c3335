Namespace Integracion_Contable
''' <summary>Integración de las transferencias de productos entre sucursales en asientos.</summary>
Public Class TransferenciasProductos
    Inherits frmIntegracionContable

    Public Sub New()
        Modulo = "Transferencias de Productos"
        ' Five types: plain Movimiento, then grouping by destination branch alone or by
        ' destination and origin, each in a per-movement and a monthly form.
        Tipos = New String() {"Movimiento", "Por Sucursal Destino", "Mensual por Sucursal Destino", "Por Sucursal Destino y Origen", "Mensual por Sucursal Destino y Origen"}
        Name = "TransferenciasProductos"
        Text = "Integración Contable - Transferencias de Productos"
    End Sub

    Protected Overrides Function Verificar() As Boolean
        ' Uses the same TR.FECHATRANSFERENCIA condition as Integrar, so the products it warns
        ' about belong to the transfers Integrar receives.
        Return Verifica(VerificaCuentasContables.VerificaCuentaMercaderiaProductosTrasferencias(EmpCodigo, Condicion("TR.FECHATRANSFERENCIA")), "Productos", "Estos Productos no poseen una Cuenta de Mercaderia asignada, y sus movimientos no se incluiran en este proceso...")
    End Function

    Protected Overrides Function Integrar() As String
        ' Val takes the leading number of the text in TextBox5.Tag, or 0 if there is none. Tipo is
        ' passed as is.
        Return welriTix.Transferencias(EmpCodigo, UsuCodigo, CodModulo, CANDECIMALESIMPORTE, codMonedaPrincipal, SucCodigo, Val(TextBox5.Tag), Condicion("TR.FECHATRANSFERENCIA"), Tipo)
    End Function

End Class
End Namespace
