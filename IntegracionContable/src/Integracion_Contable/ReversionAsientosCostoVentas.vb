Namespace Integracion_Contable
''' <summary>Reversión de los asientos de los costos de ventas: borra los asientos contables pasados de sus movimientos.</summary>
Public Class ReversionAsientosCostoVentas
    Inherits frmIntegracionContable

    Public Sub New()
        ConCentroCosto = False
        ConFechaAsiento = True
        Name = "ReversionAsientosCostoVentas"
        Text = "Reversión de Asientos de Costos de Ventas"
        cmdIntegrar.Text = "&Revertir"
    End Sub

    Protected Overrides Function Integrar() As String
        Return welriTix.EliminarAsientosCostoVentas(EmpCodigo, UsuCodigo, CondicionAsiento(), Condicion("V.FECHAVENTA"))
    End Function

End Class
End Namespace
