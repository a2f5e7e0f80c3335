Namespace Integracion_Contable
''' <summary>Control de Cheques: TalnoTec's infControlBancoCheques shown in its report.</summary>
Public Class ControlBancoCheques
    Inherits ControlMovimiento

    Public Sub New()
        ' Cheques are filtered by due date, and the subquery counts the MOVIASIENTOMOVI rows for
        ' each debit. The final False is passed to the base unchanged.
        MyBase.New("ControlBancoCheques", "Control de Cheques", "D.FECHAVENCIMIENTO", _
            "(SELECT COUNT(MA.CODDEBITO) FROM MOVIASIENTOMOVI MA WHERE MA.CODDEBITO = D.CODDEBITO)", False)
    End Sub

    Protected Overrides Function Informe(ByVal direccion As String) As DataSet
        reporte = New Reportes.infControlBancoCheques
        ' Unlike the other controls, this call passes no TextBox3, TextBox4 or label texts, only
        ' the dates and condiciones.
        Return TalnoTec.infControlBancoCheques(direccion, EmpCodigo, EmpDescripcion, Fecha1.FechaCadena, Fecha2.FechaCadena, condiciones)
    End Function

End Class
End Namespace
