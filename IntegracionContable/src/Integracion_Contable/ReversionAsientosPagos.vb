Namespace Integracion_Contable
''' <summary>Reversión de los asientos de los pagos a proveedores: borra los asientos contables pasados de sus movimientos.</summary>
Public Class ReversionAsientosPagos
    Inherits frmIntegracionContable

    Public Sub New()
        ConCentroCosto = False
        ConFechaAsiento = True
        Name = "ReversionAsientosPagos"
        Text = "Reversión de Asientos de Pagos"
        cmdIntegrar.Text = "&Revertir"
    End Sub

    Protected Overrides Function Integrar() As String
        Return welriTix.EliminarAsientosPagosProveedores(EmpCodigo, UsuCodigo, CondicionAsiento(), Condicion("P.FECHAPAGO"))
    End Function

End Class
End Namespace
