Namespace Integracion_Contable
''' <summary>Control de Depósitos: TalnoTec's infControlBancoDeposito shown in its report.</summary>
Public Class ControlBancoDeposito
    Inherits ControlMovimiento

    Public Sub New()
        ' Deposits are filtered by C.FECHA, and the subquery counts the MOVIASIENTOMOVI rows for
        ' each credit. The final False goes to the base as for cheques.
        MyBase.New("ControlBancoDeposito", "Control de Depósitos", "C.FECHA", _
            "(SELECT COUNT(MA.CODCREDITO) FROM MOVIASIENTOMOVI MA WHERE MA.CODCREDITO = C.CODCREDITO)", False)
    End Sub

    Protected Overrides Function Informe(ByVal direccion As String) As DataSet
        reporte = New Reportes.infControlBancoDeposito
        ' As with cheques, only the company, the dates and condiciones reach
        ' infControlBancoDeposito.
        Return TalnoTec.infControlBancoDeposito(direccion, EmpCodigo, EmpDescripcion, Fecha1.FechaCadena, Fecha2.FechaCadena, condiciones)
    End Function

End Class
End Namespace
