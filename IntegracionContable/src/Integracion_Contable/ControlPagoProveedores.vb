Namespace Integracion_Contable
''' <summary>Control de Pagos a Proveedores: TalnoTec's infControlPagosProveedores shown in its report.</summary>
Public Class ControlPagoProveedores
    Inherits ControlMovimiento

    ''' <summary>
    ''' Payments are dated by P.FECHAPAGO and linked through CODPAGANZAS on both sides. A payment
    ''' with no matching MOVIASIENTOMOVI row counts 0 and shows only under the not-integrated
    ''' choice.
    ''' </summary>
    Public Sub New()
        MyBase.New("ControlPagoProveedores", "Control de Pagos a Proveedores", "P.FECHAPAGO", _
            "(SELECT COUNT(MA.CODPAGANZAS) FROM MOVIASIENTOMOVI MA WHERE MA.CODPAGANZAS = P.CODPAGANZAS)")
    End Sub

    Protected Overrides Function Informe(ByVal direccion As String) As DataSet
        reporte = New Reportes.infControlPagosProveedores
        ' The report class and function are named in the plural, unlike this screen.
        Return TalnoTec.infControlPagosProveedores(direccion, EmpCodigo, EmpDescripcion, TextBox3.Text, TextBox4.Text, Fecha1.FechaCadena, Fecha2.FechaCadena, Label8.Text, Label9.Text, condiciones)
    End Function

End Class
End Namespace
