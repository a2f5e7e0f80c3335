Namespace Integracion_Contable
''' <summary>Control de Devoluciones de Ventas: TalnoTec's infControlDevolucionVentas shown in its report.</summary>
Public Class ControlDevolucionVentas
    Inherits ControlMovimiento

    ''' <summary>
    ''' Uses the same date column and alias D as the purchase-returns report, but the count reads
    ''' MOVIASIENTOMOVI.CODDEVOLUCION. Sale returns and purchase returns are told apart by which
    ''' column holds the code.
    ''' </summary>
    Public Sub New()
        MyBase.New("ControlDevolucionVentas", "Control de Devoluciones de Ventas", "D.FECHADEVOLUCION", _
            "(SELECT COUNT(MA.CODDEVOLUCION) FROM MOVIASIENTOMOVI MA WHERE MA.CODDEVOLUCION = D.CODDEVOLUCION)")
    End Sub

    Protected Overrides Function Informe(ByVal direccion As String) As DataSet
        reporte = New Reportes.infControlDevolucionVentas
        ' The argument list matches the other control reports; only the report class and the
        ' function change.
        Return TalnoTec.infControlDevolucionVentas(direccion, EmpCodigo, EmpDescripcion, TextBox3.Text, TextBox4.Text, Fecha1.FechaCadena, Fecha2.FechaCadena, Label8.Text, Label9.Text, condiciones)
    End Function

End Class
End Namespace
