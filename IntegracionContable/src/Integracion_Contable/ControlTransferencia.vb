Namespace Integracion_Contable
''' <summary>Control de Transferencias: TalnoTec's infControlTransferencia shown in its report.</summary>
Public Class ControlTransferencia
    Inherits ControlMovimiento

    ''' <summary>
    ''' Transfers are dated by TR.FECHATRANSFERENCIA. The count of MOVIASIENTOMOVI rows with the
    ''' transfer's CODTRANSFERENCIA decides between integrated (above 0) and not integrated (0).
    ''' </summary>
    Public Sub New()
        MyBase.New("ControlTransferencia", "Control de Transferencias", "TR.FECHATRANSFERENCIA", _
            "(SELECT COUNT(MA.CODTRANSFERENCIA) FROM MOVIASIENTOMOVI MA WHERE MA.CODTRANSFERENCIA = TR.CODTRANSFERENCIA)")
    End Sub

    Protected Overrides Function Informe(ByVal direccion As String) As DataSet
        reporte = New Reportes.infControlTransferencia
        ' The branch range, both dates and the built filter go to the report function.
        Return TalnoTec.infControlTransferencia(direccion, EmpCodigo, EmpDescripcion, TextBox3.Text, TextBox4.Text, Fecha1.FechaCadena, Fecha2.FechaCadena, Label8.Text, Label9.Text, condiciones)
    End Function

End Class
End Namespace
