Namespace Integracion_Contable
''' <summary>Reversión del libro de ventas: quita lo integrado de las ventas de stock o de clientes que no pasó a asientos.</summary>
Public Class ReversionIntegracionContableVentas
    Inherits frmIntegracionContable

    Public Sub New()
        ConCentroCosto = False
        Tipos = New String() {"Ventas de Stock", "Ventas de Clientes"}
        Name = "ReversionIntegracionContableVentas"
        Text = "Reversión del Libro de Ventas"
        Label5.Text = "Ventas"
        cmdIntegrar.Text = "&Revertir"
    End Sub

    Protected Overrides Function Integrar() As String
        If Tipo = 1 Then Return welriTix.EliminarIntegracionVentasStock(EmpCodigo, Condicion("VE.FECHAVENTA"))
        Return welriTix.EliminarIntegracionVentasClientes(EmpCodigo, Condicion("VE.FECHAVENTA"))
    End Function

End Class
End Namespace
