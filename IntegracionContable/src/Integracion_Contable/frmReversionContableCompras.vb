Namespace Integracion_Contable
''' <summary>Reversión del libro de compras: quita lo integrado de las compras de stock o de proveedores que no pasó a asientos.</summary>
Public Class frmReversionContableCompras
    Inherits frmIntegracionContable

    Public Sub New()
        ConCentroCosto = False
        Tipos = New String() {"Compras de Stock", "Compras de Proveedores"}
        Name = "frmReversionContableCompras"
        Text = "Reversión del Libro de Compras"
        Label5.Text = "Compras"
        cmdIntegrar.Text = "&Revertir"
    End Sub

    Protected Overrides Function Integrar() As String
        If Tipo = 1 Then Return welriTix.EliminarIntegracionComprasStock(EmpCodigo, Condicion("C.FECHACOMPRA"))
        Return welriTix.EliminarIntegracionComprasProveedores(EmpCodigo, Condicion("C.FECHACOMPRA"))
    End Function

End Class
End Namespace
