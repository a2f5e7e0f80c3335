Namespace Integracion_Contable
''' <summary>Control de Producción de Matadero: TalnoTec's infControlProduccionMatadero shown in its report.</summary>
Public Class ControlProduccionMatadero
    Inherits ControlMovimiento

    ''' <summary>
    ''' Here the alias P is the production table, dated by FECHAPRODUCCION. Its CODPRODUCCION is
    ''' matched against MOVIASIENTOMOVI.CODPRODUCCIONMATADERO, and a count above 0 marks a run as
    ''' integrated.
    ''' </summary>
    Public Sub New()
        MyBase.New("ControlProduccionMatadero", "Control de Producción de Matadero", "P.FECHAPRODUCCION", _
            "(SELECT COUNT(MA.CODPRODUCCIONMATADERO) FROM MOVIASIENTOMOVI MA WHERE MA.CODPRODUCCIONMATADERO = P.CODPRODUCCION)")
    End Sub

    Protected Overrides Function Informe(ByVal direccion As String) As DataSet
        reporte = New Reportes.infControlProduccionMatadero
        ' Passes the same branch range, dates and filter as the other control reports.
        Return TalnoTec.infControlProduccionMatadero(direccion, EmpCodigo, EmpDescripcion, TextBox3.Text, TextBox4.Text, Fecha1.FechaCadena, Fecha2.FechaCadena, Label8.Text, Label9.Text, condiciones)
    End Function

End Class
End Namespace
