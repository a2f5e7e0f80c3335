Namespace Integracion_Contable
''' <summary>Reversión de los asientos de las cobranzas: borra los asientos contables pasados de sus movimientos.</summary>
Public Class ReversionAsientosCobranzas
    Inherits frmIntegracionContable

    Public Sub New()
        ConCentroCosto = False
        ConFechaAsiento = True
        Name = "ReversionAsientosCobranzas"
        Text = "Reversión de Asientos de Cobranzas"
        cmdIntegrar.Text = "&Revertir"
    End Sub

    Protected Overrides Function Integrar() As String
        Return welriTix.EliminarAsientosCobranzas(EmpCodigo, UsuCodigo, CondicionAsiento(), Condicion("C.FECHACOBRO"))
    End Function

End Class
End Namespace
