Namespace Integracion_Contable
''' <summary>Control de Cobros a Clientes: TalnoTec's infControlCobroClientes shown in its report.</summary>
Public Class ControlCobroClientes
    Inherits ControlMovimiento

    Public Sub New()
        ' Collections are filtered by C.FECHACOBRO, and the subquery counts the MOVIASIENTOMOVI
        ' rows whose CODCOBRANZA matches each collection.
        MyBase.New("ControlCobroClientes", "Control de Cobros a Clientes", "C.FECHACOBRO", _
            "(SELECT COUNT(CV.CODCOBRANZA) FROM MOVIASIENTOMOVI CV WHERE CV.CODCOBRANZA = C.CODCOBRANZA)")
    End Sub

    Protected Overrides Function Informe(ByVal direccion As String) As DataSet
        reporte = New Reportes.infControlCobroClientes
        ' The report object is set first, then infControlCobroClientes receives the text boxes,
        ' the date strings, the labels and condiciones.
        Return TalnoTec.infControlCobroClientes(direccion, EmpCodigo, EmpDescripcion, TextBox3.Text, TextBox4.Text, Fecha1.FechaCadena, Fecha2.FechaCadena, Label8.Text, Label9.Text, condiciones)
    End Function

End Class
End Namespace
