Namespace Integracion_Contable
''' <summary>
''' Las pantallas que el menú principal abre por un nombre con el que no están en el árbol: cada
''' clase toma la pantalla existente que hace ese trabajo.
''' </summary>
Public Class EliminarPropuestaAsiento
    Inherits IntegracionContable.EliminaPropuestaAsiento
End Class

Public Class PropuestaAsiento
    Inherits IntegracionContable.RangoPropuestaAsiento
End Class

Public Class ReversionAsientos
    Inherits IntegracionContable.RevertirTraspasoAContabilidad
End Class

''' <summary>
''' Generación de Asientos: traspasa las propuestas de asiento a la contabilidad, lo que Reversión
''' de Asientos deshace.
''' </summary>
Public Class frmTraspasoContabilidad
    Inherits IntegracionContable.TraspasoContabilidad
End Class

Public Class RangoProductosCuentaContable
    Inherits RangoControlCuentaMercaderia
End Class

''' <summary>
''' Ventas › Stock, Clientes y Costos abren la misma pantalla de integración de ventas, cada una
''' con su opción marcada al abrir y al limpiar (Limpiar ya marca la de clientes), y con su propio nombre para que las tres puedan
''' estar abiertas a la vez.
''' </summary>
Public Class frmIntegracionContableVentas
    Inherits frmIntegracionContableVentasClientes
    Private Sub Opcion(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load, cmdLimpiar.Click
        CheckBox9.Checked = CheckBox9.Enabled
    End Sub
End Class

Public Class frmIntegracionContableVentasEnClientes
    Inherits frmIntegracionContableVentasClientes
    Public Sub New()
        Name = "frmIntegracionContableVentasEnClientes"
    End Sub
End Class

Public Class frmIntegracionContableVentasCostos
    Inherits frmIntegracionContableVentasClientes
    Public Sub New()
        Name = "frmIntegracionContableVentasCostos"
    End Sub
    Private Sub Opcion(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load, cmdLimpiar.Click
        CheckBox1.Checked = True
    End Sub
End Class
End Namespace
