Namespace Integracion_Contable
''' <summary>Integración de los pagos a proveedores en asientos.</summary>
Public Class frmIntegracionContableProveedores
    Inherits frmIntegracionContable

    Public Sub New()
        Modulo = "Pagos a Proveedores"
        Name = "frmIntegracionContableProveedores"
        Text = "Integración Contable - Pagos a Proveedores"
    End Sub

    ''' <summary>The button the menu grants the permission on: the one that integrates.</summary>
    Friend ReadOnly Property cmdMostrar() As Button
        Get
            Return cmdIntegrar
        End Get
    End Property

    Protected Overrides Function Verificar() As Boolean
        ' A missing exchange-difference account always stops the process.
        Return Verifica(VerificaCuentasContables.VerificaProveedoresPagos(EmpCodigo, Condicion("P.FECHAPAGO")), "Proveedores", "Estos Proveedores no poseen una cuenta contable asignada, y sus recibos no se incluiran en este proceso...") _
            AndAlso Verifica(VerificaCuentasContables.VerificaFormaPago(EmpCodigo, Condicion("P.FECHAPAGO")), "Formas de Pago", "Estas Formas de Pago no poseen una cuenta contable asignada, y sus recibos no se incluiran en este proceso...") _
            AndAlso Verifica(VerificaCuentasContables.VerificaGastosDiferenciaCambio(EmpCodigo, Condicion("P.FECHAPAGO")), "Diferencias de Cambios", "Estos Tipos de gastos no poseen una cuenta contable asignada para los recibos con diferencia de cambio, ESTE PROCESO NO CONTINUARA...", True)
    End Function

    Protected Overrides Function Integrar() As String
        ' The credit notes of the same dates are the ones whose payments are left out.
        Return welriTix.PagosAProveedores(EmpCodigo, UsuCodigo, CodModulo, CANDECIMALESIMPORTE, codMonedaPrincipal, SucCodigo, Val(TextBox5.Tag), Condicion("P.FECHAPAGO"), " WHERE 1 = 1 " & Condicion("NC.FECHACOMPROBANTE"), 1)
    End Function

End Class
End Namespace
