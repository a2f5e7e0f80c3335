Namespace Integracion_Contable
''' <summary>Cuentas Contables de Tipos de Gastos: expense types with or without their account.</summary>
Public Class RangoGastoConCta
    Inherits RangoConCta

    Public Sub New()
        MyBase.New("RangoGastoConCta", "Cuentas Contables de Tipos de Gastos", "Tipo de Gasto", "TIPOGASTODET", _
            "DESTIPOGASTODET", "CODTIPOGASTODET", "NUMTIPOGASTODET", "TG")
    End Sub

    Protected Overrides Function Informe(ByVal direccion As String) As DataSet
        reporte = New Reportes.InfGastoConCta
        Return TalnoTec.InfGastoConCta(direccion, TextBox1.Text, TextBox2.Text, EmpCodigo, EmpDescripcion, condiciones)
    End Function

End Class
End Namespace
