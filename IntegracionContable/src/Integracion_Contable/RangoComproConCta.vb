Namespace Integracion_Contable
''' <summary>Cuentas Contables de Comprobantes: voucher types with or without their account.</summary>
Public Class RangoComproConCta
    Inherits RangoConCta

    Public Sub New()
        ' No entry-date column is given, so the base hides the date and zone controls. The number
        ' range filters TC.NUMTIPOCOMPRO, and the account choice tests TC.CODPLANCUENTA.
        MyBase.New("RangoComproConCta", "Cuentas Contables de Comprobantes", "Comprobante", "TIPOCOMPROBANTE", _
            "DESCOMPROBANTE", "CODCOMPROBANTE", "NUMTIPOCOMPRO", "TC")
    End Sub

    Protected Overrides Function Informe(ByVal direccion As String) As DataSet
        reporte = New Reportes.InfComproConCta
        ' The range box texts go through unchanged, next to condiciones.
        Return TalnoTec.InfComproConCta(direccion, TextBox1.Text, TextBox2.Text, EmpCodigo, EmpDescripcion, condiciones)
    End Function

End Class
End Namespace
