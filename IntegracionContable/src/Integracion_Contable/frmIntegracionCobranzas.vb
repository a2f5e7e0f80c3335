Namespace Integracion_Contable
''' <summary>Integración de los cobros a clientes en asientos.</summary>
Public Class frmIntegracionCobranzas
    Inherits frmIntegracionContable

    ''' <summary>
    ''' Modulo names this module for the base screen; no Tipos list is set here, and Integrar passes
    ''' a fixed 1 as its last argument.
    ''' </summary>
    Public Sub New()
        Modulo = "Cobros a Clientes"
        Name = "frmIntegracionCobranzas"
        Text = "Integración Contable - Cobros a Clientes"
    End Sub

    ''' <summary>
    ''' Three checks run on the receipts with CO.FECHACOBRO in the chosen range. AndAlso evaluates a
    ''' later Verifica only when the earlier ones returned True, so the first False ends Verificar
    ''' with False.
    ''' </summary>
    Protected Overrides Function Verificar() As Boolean
        Return Verifica(VerificaCuentasContables.VerificaClientesCobranza(EmpCodigo, Condicion("CO.FECHACOBRO")), "Clientes", "Estos Clientes no poseen una cuenta contable asignada, y sus recibos no se incluiran en este proceso...") _
            AndAlso Verifica(VerificaCuentasContables.VerificaFormaDeCobroCaja(EmpCodigo, Condicion("CO.FECHACOBRO")), "Formas de Cobro", "Estas Formas de Cobro no poseen una cuenta contable asignada A SU CAJA, y sus recibos no se incluiran en este proceso...") _
            AndAlso Verifica(VerificaCuentasContables.VerificaIngresoCaja(EmpCodigo, Condicion("CO.FECHACOBRO")), "Recibos sin ingreso en Caja", "Estos Recibos no poseen un ingreso en CAJA y no se incluiran en este proceso...")
    End Function

    ''' <summary>
    ''' Uses the same CO.FECHACOBRO condition as Verificar, so the receipts that were checked are
    ''' the ones integrated.
    ''' </summary>
    Protected Overrides Function Integrar() As String
        ' CobrosAClientes makes one entry per receipt whatever the type.
        Return welriTix.CobrosAClientes(EmpCodigo, UsuCodigo, CodModulo, CANDECIMALESIMPORTE, codMonedaPrincipal, SucCodigo, Val(TextBox5.Tag), Condicion("CO.FECHACOBRO"), 1)
    End Function

End Class
End Namespace
