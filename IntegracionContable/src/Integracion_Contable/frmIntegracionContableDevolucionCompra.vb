Namespace Integracion_Contable
''' <summary>Integración de las devoluciones de compras en asientos, por movimiento o por día.</summary>
Public Class frmIntegracionContableDevolucionCompra
    Inherits frmIntegracionContable

    ''' <summary>
    ''' Offers the same Movimiento and Diario choice as sales returns; the choice reaches
    ''' DevolucionesDeCompras as Tipo.
    ''' </summary>
    Public Sub New()
        Modulo = "Devoluciones de Compras"
        Tipos = New String() {"Movimiento", "Diario"}
        Name = "frmIntegracionContableDevolucionCompra"
        Text = "Integración Contable - Devoluciones de Compras"
    End Sub

    ''' <summary>
    ''' Checks receipt type, supplier and product goods account for returns with D.FECHADEVOLUCION
    ''' in range. Unlike sales returns, there is no cost-account check. A later check runs only when
    ''' the earlier ones returned True.
    ''' </summary>
    Protected Overrides Function Verificar() As Boolean
        Return Verifica(VerificaCuentasContables.VerificaComprobantesDevolucionesCompras(EmpCodigo, Condicion("D.FECHADEVOLUCION")), "Tipos de Comprobantes", "Estos Tipos de Comprobantes no poseen una cuenta contable asignada, y sus movimientos no se incluiran en este proceso...") _
            AndAlso Verifica(VerificaCuentasContables.VerificaProveedoresDevoluciones(EmpCodigo, Condicion("D.FECHADEVOLUCION")), "Proveedores", "Estos Proveedores no poseen una cuenta contable asignada, y sus movimientos no se incluiran en este proceso...") _
            AndAlso Verifica(VerificaCuentasContables.VerificaCuentaMercaderiaProductosDevolCompras(EmpCodigo, Condicion("D.FECHADEVOLUCION")), "Productos", "Estos Productos no poseen una cuenta de mercaderia asignada, y sus movimientos no se incluiran en este proceso...")
    End Function

    ''' <summary>
    ''' The two empty strings leave the branch conditions blank, as in sales returns. The date
    ''' condition matches Verificar's, so the returns checked are the ones integrated.
    ''' </summary>
    Protected Overrides Function Integrar() As String
        Return welriTix.DevolucionesDeCompras(EmpCodigo, UsuCodigo, CodModulo, CANDECIMALESIMPORTE, codMonedaPrincipal, SucCodigo, Val(TextBox5.Tag), Condicion("D.FECHADEVOLUCION"), "", "", Tipo)
    End Function

End Class
End Namespace
