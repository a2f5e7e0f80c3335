Namespace Integracion_Contable
''' <summary>Control de Devoluciones de Compras: TalnoTec's infControlDevolucionCompras shown in its report.</summary>
Public Class ControlDevolucionCompras
    Inherits ControlMovimiento

    ''' <summary>
    ''' The subquery matches MOVIASIENTOMOVI.CODDEVOLUCIONCOMPRA to the return's CODDEVOLUCION. A
    ''' return with two accounting rows counts 2 and passes the integrated filter; one with none
    ''' passes only the not-integrated filter.
    ''' </summary>
    Public Sub New()
        MyBase.New("ControlDevolucionCompras", "Control de Devoluciones de Compras", "D.FECHADEVOLUCION", _
            "(SELECT COUNT(MA.CODDEVOLUCIONCOMPRA) FROM MOVIASIENTOMOVI MA WHERE MA.CODDEVOLUCIONCOMPRA = D.CODDEVOLUCION)")
    End Sub

    Protected Overrides Function Informe(ByVal direccion As String) As DataSet
        reporte = New Reportes.infControlDevolucionCompras
        ' Uses the same argument order as the other control reports, with condiciones last.
        Return TalnoTec.infControlDevolucionCompras(direccion, EmpCodigo, EmpDescripcion, TextBox3.Text, TextBox4.Text, Fecha1.FechaCadena, Fecha2.FechaCadena, Label8.Text, Label9.Text, condiciones)
    End Function

End Class
End Namespace
