Namespace Integracion_Contable
''' <summary>Integración de las compras de stock al libro de compras, locales o importaciones según el menú.</summary>
Public Class frmIntegracionContableCompras
    Inherits frmIntegracionContable

    Dim importaciones As Boolean

    Public Sub New()
        ConCentroCosto = False
        Name = "frmIntegracionContableCompras"
    End Sub

    Private Sub frmIntegracionContableCompras_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The Locales and Importaciones items set the flags after creating the screen, before it opens.
        importaciones = Principal.comprasImportaciones = "1"
        Text = "Integración de Compras - Stock " & If(importaciones, "Importaciones", "Locales")
    End Sub

    Protected Overrides Function Verificar() As Boolean
        Return Verifica(VerificaCuentasContables.VerificaProveedoresCompraStock(EmpCodigo, Compras()), "Proveedores", "Estos Proveedores no poseen una cuenta contable asignada, y sus facturas no se incluiran en este proceso...") _
            AndAlso Verifica(VerificaCuentasContables.VerificaProductosCompras(EmpCodigo, Compras()), "Productos", "Estos Productos no poseen una cuenta de mercaderia asignada, y sus facturas no se incluiran en este proceso...") _
            AndAlso Verifica(VerificaCuentasContables.VerificaFormaPagoCompras(EmpCodigo, Compras()), "Forma de Pago", "Estas Formas de Pago no poseen una cuenta contable asignada, las facturas con estas formas de pago no se incluiran en este proceso...") _
            AndAlso Verifica(VerificaCuentasContables.VerificaContadoFormaPagoCompras(EmpCodigo, Compras()), "Compras Contado", "Estas Compras Contado no tienen forma de pago indicada, no se integraran correctamente...")
    End Function

    ''' <summary>The date range with the kind of purchase the menu item chose: the checks and the integration take the same purchases.</summary>
    Private Function Compras() As String
        Return Condicion("C.FECHACOMPRA") & If(importaciones, "AND C.IMPORTACION = 1 ", "AND ISNULL(C.IMPORTACION, 0) <> 1 ")
    End Function

    Protected Overrides Function Integrar() As String
        Return welriTix.ComprasStock(EmpCodigo, UsuCodigo, CANDECIMALESIMPORTE, Compras())
    End Function

End Class
End Namespace
