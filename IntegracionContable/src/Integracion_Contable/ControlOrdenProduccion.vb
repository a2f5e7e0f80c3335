Namespace Integracion_Contable
''' <summary>Control de Orden de Producción: TalnoTec's infControlOrdenProduccion shown in its report.</summary>
Public Class ControlOrdenProduccion
    Inherits ControlMovimiento

    ''' <summary>
    ''' Orders are dated by OP.FECHAOP. An order counts as integrated once any MOVIASIENTOMOVI row
    ''' carries its CODORDENPRODUCCION, so a count of 1 passes the "&gt; 0" filter.
    ''' </summary>
    Public Sub New()
        MyBase.New("ControlOrdenProduccion", "Control de Orden de Producción", "OP.FECHAOP", _
            "(SELECT COUNT(MA.CODORDENPRODUCCION) FROM MOVIASIENTOMOVI MA WHERE MA.CODORDENPRODUCCION = OP.CODORDENPRODUCCION)")
    End Sub

    Protected Overrides Function Informe(ByVal direccion As String) As DataSet
        reporte = New Reportes.infControlOrdenProduccion
        ' condiciones arrives with the integration condition that ArmarCondicion added.
        Return TalnoTec.infControlOrdenProduccion(direccion, EmpCodigo, EmpDescripcion, TextBox3.Text, TextBox4.Text, Fecha1.FechaCadena, Fecha2.FechaCadena, Label8.Text, Label9.Text, condiciones)
    End Function

End Class
End Namespace
