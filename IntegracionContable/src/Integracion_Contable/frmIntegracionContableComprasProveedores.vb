Namespace Integracion_Contable
''' <summary>Integración de las compras de proveedores (gastos) al libro de compras.</summary>
Public Class frmIntegracionContableComprasProveedores
    Inherits frmIntegracionContable

    ''' <summary>
    ''' ConCentroCosto is False and no Modulo or Tipos are set. Integrar passes only company, user,
    ''' decimals and the date condition.
    ''' </summary>
    Public Sub New()
        ConCentroCosto = False
        Name = "frmIntegracionContableComprasProveedores"
        Text = "Integración de Compras - Proveedores"
    End Sub

    ''' <summary>
    ''' Runs the supplier check and then the expense-type check on purchases with C.FECHACOMPRA in
    ''' range. The expense-type check runs only if the supplier check returned True.
    ''' </summary>
    Protected Overrides Function Verificar() As Boolean
        Return Verifica(VerificaCuentasContables.VerificaProveedoresCompras(EmpCodigo, Condicion("C.FECHACOMPRA")), "Proveedores", "Estos Proveedores no poseen una cuenta contable asignada, y sus facturas no se incluiran en este proceso...") _
            AndAlso Verifica(VerificaCuentasContables.VerificaTipoGastoCompra(EmpCodigo, Condicion("C.FECHACOMPRA")), "Tipos de Gastos", "Estos Tipos de Gastos no poseen una cuenta contable asignada, y sus facturas no se incluiran en este proceso...")
    End Function

    ''' <summary>
    ''' Uses the same C.FECHACOMPRA condition as Verificar and adds no import filter.
    ''' </summary>
    Protected Overrides Function Integrar() As String
        Return welriTix.ComprasProveedores(EmpCodigo, UsuCodigo, CANDECIMALESIMPORTE, Condicion("C.FECHACOMPRA"))
    End Function

End Class
End Namespace
