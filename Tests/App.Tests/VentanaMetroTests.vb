Imports System.Windows.Forms
Imports Integracion_Contable
Imports Xunit

''' <summary>La otra versión de la ventana principal, MDIIntegracion2, que ningún menú abre.</summary>
Public Class VentanaMetroTests

    <Fact>
    Public Sub MDIIntegracion2ArmaSuMenuLateralMuestraLaSesionYAbreSusPantallas()
        ' Sesion fills the shared session globals and loads branch 9501. The description has a
        ' trailing space, while the check on MetroLink2 expects the trimmed "Sucursal 95".
        Sesion(9501, "T95", "Sucursal 95 ")
        Using ventana As New MDIIntegracion2
            ventana.Show()
            Application.DoEvents()

            ' Only side-menu items that are both Available and Enabled are compared, so hidden or
            ' disabled entries do not count.
            Assert.Equal({"Movimientos", "Procesos", "Informes", "Seguridad"}, ventana.MenuLateral.Items.Cast(Of ToolStripItem).Where(Function(i) i.Available AndAlso i.Enabled).Select(Function(i) i.Text))
            Assert.Equal({"Stock", "Proveedores"}, ventana.ComprasToolStripMenuItem.DropDownItems.Cast(Of ToolStripItem).Select(Function(i) i.Text))
            Assert.Equal("Sucursal 95", ventana.MetroLink2.Text)
            Assert.Equal("PC 127.0.0.1", ventana.MetroLink1.Text)
            Assert.StartsWith("Elrivo - Integración Contable - Versión: ", ventana.MetroLabel1.Text)

            ' DoEvents after the click lets the child form finish opening before MdiChildren is
            ' read.
            ventana.StockToolStripMenuItem.PerformClick()
            Application.DoEvents()
            ' Single fails if the click opened no child window or more than one.
            Assert.IsType(Of frmIntegracionContableCompras)(ventana.MdiChildren.Single)
        End Using
    End Sub

End Class
