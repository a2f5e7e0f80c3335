Namespace Integracion_Contable
''' <summary>Integración de las devoluciones de ventas en asientos, por movimiento o por día.</summary>
Public Class frmIntegracionContableDevolucion
    Inherits frmIntegracionContable

    ''' <summary>
    ''' Tipos offers Movimiento and Diario; the chosen one becomes the last argument of
    ''' DevolucionesDeVentas.
    ''' </summary>
    Public Sub New()
        Modulo = "Devoluciones de Ventas"
        Tipos = New String() {"Movimiento", "Diario"}
        Name = "frmIntegracionContableDevolucion"
        Text = "Integración Contable - Devoluciones de Ventas"
    End Sub

    ''' <summary>
    ''' Four checks run on returns with D.FECHADEVOLUCION in range: receipt type, customer, product
    ''' goods account and product cost account. Both product checks carry the title Productos, so
    ''' only their messages tell them apart. Each check runs only when every earlier one returned
    ''' True.
    ''' </summary>
    Protected Overrides Function Verificar() As Boolean
        Return Verifica(VerificaCuentasContables.VerificaComprobantesDevoluciones(EmpCodigo, Condicion("D.FECHADEVOLUCION")), "Tipos de Comprobantes", "Estos Tipos de Comprobantes no poseen una cuenta contable asignada, y sus movimientos no se incluiran en este proceso...") _
            AndAlso Verifica(VerificaCuentasContables.VerificaClientesDevoluciones(EmpCodigo, Condicion("D.FECHADEVOLUCION")), "Clientes", "Estos Clientes no poseen una cuenta contable asignada, y sus movimientos no se incluiran en este proceso...") _
            AndAlso Verifica(VerificaCuentasContables.VerificaCuentaMercaderiaProductosDevoluciones(EmpCodigo, Condicion("D.FECHADEVOLUCION")), "Productos", "Estos Productos no poseen una cuenta de mercaderia asignada, y sus movimientos no se incluiran en este proceso...") _
            AndAlso Verifica(VerificaCuentasContables.VerificaCuentaCostoProductosDevoluciones(EmpCodigo, Condicion("D.FECHADEVOLUCION")), "Productos", "Estos Productos no poseen una cuenta de costo asignada, y sus movimientos no se incluiran en este proceso...")
    End Function

    ''' <summary>
    ''' Passes module, decimals, main currency, branch and Val(TextBox5.Tag) like the other entry
    ''' screens. It reuses Verificar's D.FECHADEVOLUCION condition, so the checked returns and the
    ''' integrated returns are identical.
    ''' </summary>
    Protected Overrides Function Integrar() As String
        ' No branch filter: both branch conditions go empty.
        Return welriTix.DevolucionesDeVentas(EmpCodigo, UsuCodigo, CodModulo, CANDECIMALESIMPORTE, codMonedaPrincipal, SucCodigo, Val(TextBox5.Tag), Condicion("D.FECHADEVOLUCION"), "", "", Tipo)
    End Function

End Class
End Namespace
