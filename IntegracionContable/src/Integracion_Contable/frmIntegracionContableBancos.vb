Namespace Integracion_Contable
''' <summary>Integración de los depósitos bancarios (créditos) en asientos.</summary>
Public Class frmIntegracionContableBancos
    Inherits frmIntegracionContable

    ''' <summary>
    ''' Tipos offers Movimiento and Diario; the user's choice reaches welriTix.Depositos as Tipo.
    ''' </summary>
    Public Sub New()
        Modulo = "Depósitos"
        Tipos = New String() {"Movimiento", "Diario"}
        Name = "frmIntegracionContableBancos"
        Text = "Integración Contable - Depósitos"
    End Sub

    ''' <summary>
    ''' Checks the bank account, the credit type and the associated cash box for credits with
    ''' C.FECHA in range. AndAlso stops at the first Verifica that returns False, and Verificar then
    ''' returns False.
    ''' </summary>
    Protected Overrides Function Verificar() As Boolean
        Return Verifica(VerificaCuentasContables.VerificaCuentaBancariaCreditos(EmpCodigo, Condicion("C.FECHA")), "Cuenta Bancaria", "Estas Cuentas Bancarias no poseen una cuenta contable asignada, y sus movimientos no se incluiran en este proceso...") _
            AndAlso Verifica(VerificaCuentasContables.VerificaTipoCredito(EmpCodigo, Condicion("C.FECHA")), "Tipo de Crédito", "Estos Tipos de Créditos no poseen una cuenta contable asignada, y sus movimientos no se incluiran en este proceso...") _
            AndAlso Verifica(VerificaCuentasContables.VerificaCajaAsociada(EmpCodigo, Condicion("C.FECHA")), "Caja", "Estas Cajas no poseen una cuenta contable asignada, y sus movimientos no se incluiran en este proceso...")
    End Function

    ''' <summary>
    ''' Takes the same C.FECHA condition as Verificar. Val(TextBox5.Tag) yields 0 when the tag holds
    ''' no leading number.
    ''' </summary>
    Protected Overrides Function Integrar() As String
        Return welriTix.Depositos(EmpCodigo, UsuCodigo, CodModulo, CANDECIMALESIMPORTE, codMonedaPrincipal, SucCodigo, Val(TextBox5.Tag), Condicion("C.FECHA"), Tipo)
    End Function

End Class
End Namespace
