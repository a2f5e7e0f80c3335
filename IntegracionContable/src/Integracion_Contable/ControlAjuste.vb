Namespace Integracion_Contable
''' <summary>Control de Ajustes: TalnoTec's infControlAjuste shown in its report.</summary>
Public Class ControlAjuste
    Inherits ControlMovimiento

    Public Sub New()
        ' Adjustments are filtered by A.FECHAAJUSTE, and the subquery counts the MOVIASIENTOMOVI
        ' rows that point to each adjustment.
        MyBase.New("ControlAjuste", "Control de Ajustes", "A.FECHAAJUSTE", _
            "(SELECT COUNT(MA.CODAJUSTE) FROM MOVIASIENTOMOVI MA WHERE MA.CODAJUSTE = A.CODAJUSTE)")
    End Sub

    Protected Overrides Function Informe(ByVal direccion As String) As DataSet
        ' reporte is set before the data is returned, so the caller pairs this dataset with its
        ' matching report.
        reporte = New Reportes.infControlAjuste
        Return TalnoTec.infControlAjuste(direccion, EmpCodigo, EmpDescripcion, TextBox3.Text, TextBox4.Text, Fecha1.FechaCadena, Fecha2.FechaCadena, Label8.Text, Label9.Text, condiciones)
    End Function

End Class
End Namespace
