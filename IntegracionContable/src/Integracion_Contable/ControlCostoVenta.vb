Namespace Integracion_Contable
''' <summary>Control de Costos de Ventas: TalnoTec's infControlCostoVentas shown in its report.</summary>
Public Class ControlCostoVenta
    Inherits ControlMovimiento

    ''' <summary>
    ''' Dates are filtered on V.FECHAVENTA. The subquery counts the MOVIASIENTOMOVI rows whose
    ''' CODVENTA is the sale's, so 0 rows means not integrated and 1 or more means integrated.
    ''' </summary>
    Public Sub New()
        MyBase.New("ControlCostoVenta", "Control de Costos de Ventas", "V.FECHAVENTA", _
            "(SELECT COUNT(CV.CODVENTA) FROM MOVIASIENTOMOVI CV WHERE CV.CODVENTA = V.CODVENTA)")
    End Sub

    Protected Overrides Function Informe(ByVal direccion As String) As DataSet
        reporte = New Reportes.infControlCostoVentas
        ' Receives both branch-range boxes and their labels, both dates as strings, and the filter
        ' that ArmarCondicion built in condiciones.
        Return TalnoTec.infControlCostoVentas(direccion, EmpCodigo, EmpDescripcion, TextBox3.Text, TextBox4.Text, Fecha1.FechaCadena, Fecha2.FechaCadena, Label8.Text, Label9.Text, condiciones)
    End Function

End Class
End Namespace
