Namespace Integracion_Contable
''' <summary>Reversión de los asientos de las devoluciones de ventas: borra los asientos contables pasados de sus movimientos.</summary>
Public Class ReversionAsientosDevolucion
    Inherits frmIntegracionContable

    Public Sub New()
        ConCentroCosto = False
        ConFechaAsiento = True
        Name = "ReversionAsientosDevolucion"
        Text = "Reversión de Asientos de Devolución"
        cmdIntegrar.Text = "&Revertir"
    End Sub

    Protected Overrides Function Integrar() As String
        Return welriTix.EliminarAsientosDevoluciones(EmpCodigo, UsuCodigo, CondicionAsiento(), Condicion("D.FECHADEVOLUCION"))
    End Function

End Class
End Namespace
