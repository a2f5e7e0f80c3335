Namespace Integracion_Contable
''' <summary>Integración de la provisión de sueldos (cierres de liquidación) en asientos.</summary>
Public Class frmIntegracionProvisionSueldo
    Inherits frmIntegracionContable

    Public Sub New()
        Modulo = "Provisión de Sueldo"
        Name = "frmIntegracionProvisionSueldo"
        Text = "Provisión de Sueldo"
    End Sub

    ''' <summary>
    ''' Runs one Verifica per department account column instead of a fixed AndAlso chain.
    ''' </summary>
    Protected Overrides Function Verificar() As Boolean
        ' The department accounts ProvisionSueldo needs, each listed when missing.
        For Each cuenta As String In New String() {"SUELDO", "BONIFICACION", "AGUINALDO", "VACACION", "PREAVISO", "INDEMNIZACION", "APORTEPATRONAL", "SUELDOAPAGAR", "IPSAPAGAR"}
            ' 'D.CUENTA' & cuenta builds the column to check; for example, SUELDO gives
            ' D.CUENTASUELDO. The first Verifica that returns False ends Verificar, so later
            ' accounts are not listed.
            If Not Verifica(VerificaCuentasContables.VerificaCuentasDepartamentoProvision(EmpCodigo, Condicion("PC.FECHADESDE", "PC.FECHAHASTA"), "D.CUENTA" & cuenta), "Departamento", "Estos Departamentos no poseen una cuenta de " & cuenta & " asignada, y no se incluiran en este proceso...") Then Return False
        Next
        ' Reached only when all nine account checks returned True.
        Return True
    End Function

    ''' <summary>
    ''' Takes two period conditions, one on PC and one on PCR, each covering FECHADESDE and
    ''' FECHAHASTA.
    ''' </summary>
    Protected Overrides Function Integrar() As String
        Return welriTix.ProvisionSueldo(EmpCodigo, UsuCodigo, CodModulo, CANDECIMALESIMPORTE, codMonedaPrincipal, SucCodigo, Val(TextBox5.Tag), Condicion("PC.FECHADESDE", "PC.FECHAHASTA"), Condicion("PCR.FECHADESDE", "PCR.FECHAHASTA"), 1)
    End Function

End Class
End Namespace
