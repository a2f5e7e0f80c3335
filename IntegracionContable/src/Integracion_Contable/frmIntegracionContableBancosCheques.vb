Namespace Integracion_Contable
''' <summary>Integración de los cheques (débitos bancarios) en asientos.</summary>
Public Class frmIntegracionContableBancosCheques
    Inherits frmIntegracionContable

    ''' <summary>
    ''' Offers the same two choices as the deposits screen; the selected one reaches
    ''' welriTix.Cheques as Tipo.
    ''' </summary>
    Public Sub New()
        Modulo = "Cheques"
        Tipos = New String() {"Movimiento", "Diario"}
        Name = "frmIntegracionContableBancosCheques"
        Text = "Integración Contable - Cheques"
    End Sub

    ''' <summary>
    ''' Runs only two checks, bank account and then debit type, both on debits whose
    ''' D.FECHAVENCIMIENTO falls in range. The second runs only if the first returned True.
    ''' </summary>
    Protected Overrides Function Verificar() As Boolean
        Return Verifica(VerificaCuentasContables.VerificaCuentaBancariaDebitos(EmpCodigo, Condicion("D.FECHAVENCIMIENTO")), "Cuenta Bancaria", "Estas Cuentas Bancarias no poseen una cuenta contable asignada, y sus movimientos no se incluiran en este proceso...") _
            AndAlso Verifica(VerificaCuentasContables.VerificaTipoDebito(EmpCodigo, Condicion("D.FECHAVENCIMIENTO")), "Tipo de Débito", "Estos Tipos de Débito no poseen una cuenta contable asignada, y sus movimientos no se incluiran en este proceso...")
    End Function

    ''' <summary>
    ''' Filters on D.FECHAVENCIMIENTO exactly as Verificar does, so the checked debits and the
    ''' integrated debits are the same set.
    ''' </summary>
    Protected Overrides Function Integrar() As String
        Return welriTix.Cheques(EmpCodigo, UsuCodigo, CodModulo, CANDECIMALESIMPORTE, codMonedaPrincipal, SucCodigo, Val(TextBox5.Tag), Condicion("D.FECHAVENCIMIENTO"), Tipo)
    End Function

End Class
End Namespace
