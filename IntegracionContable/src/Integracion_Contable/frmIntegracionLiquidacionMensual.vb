Namespace Integracion_Contable
''' <summary>Integración de la liquidación mensual de sueldos pagada por banco en asientos.</summary>
Public Class frmIntegracionLiquidacionMensual
    Inherits frmIntegracionContable

    ''' <summary>
    ''' No Tipos are set here; both Integrar and the department check pass a fixed 1.
    ''' </summary>
    Public Sub New()
        Modulo = "Liquidación Mensual"
        Name = "frmIntegracionLiquidacionMensual"
        Text = "Liquidación Mensual"
    End Sub

    ''' <summary>
    ''' Condicion receives both the FECHADESDE and FECHAHASTA columns of the period. Departments
    ''' without a salary-payable account are checked first and bank accounts second; the second
    ''' check runs only if the first returned True.
    ''' </summary>
    Protected Overrides Function Verificar() As Boolean
        Return Verifica(VerificaCuentasContables.VerificaCuentaSueldoAPagarDepartamento(EmpCodigo, Condicion("L.FECHADESDE", "L.FECHAHASTA"), 1), "Departamento", "Estos Departamentos no poseen una cuenta de Sueldo a Pagar asignado, y no se incluiran en este proceso...") _
            AndAlso Verifica(VerificaCuentasContables.VerificaCuentaBancariaLiquidacionMensual(EmpCodigo, Condicion("L.FECHADESDE", "L.FECHAHASTA")), "Cuenta Bancaria", "Estas Cuentas Bancarias no poseen una cuenta contable asignada, y sus movimientos no se incluiran en este proceso...")
    End Function

    ''' <summary>
    ''' Uses the same two-column period condition as Verificar, so the settlements that were checked
    ''' are the ones integrated.
    ''' </summary>
    Protected Overrides Function Integrar() As String
        Return welriTix.LiquidacionMensual(EmpCodigo, UsuCodigo, CodModulo, CANDECIMALESIMPORTE, codMonedaPrincipal, SucCodigo, Val(TextBox5.Tag), Condicion("L.FECHADESDE", "L.FECHAHASTA"), 1)
    End Function

End Class
End Namespace
