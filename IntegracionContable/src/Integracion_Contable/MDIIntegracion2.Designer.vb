Namespace Integracion_Contable
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MDIIntegracion2
    Inherits MetroFramework.Forms.MetroForm

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MDIIntegracion2))
        Me.MenuLateral = New System.Windows.Forms.MenuStrip()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ComprasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StockToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ProveedoresToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.VentasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StockToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ClientesToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.CostosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CobrosAClientesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DevolucionesDeVentasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BancosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DepositosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ChequesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PagosAProveedoresToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DevolucionesDeComprasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LiquidaciónDeSalarioToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AcreditaciónDeAnticipoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LiquidaciónDeAnticipoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ProvisiónDeSueldoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LiquidaciónDeSueldoToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.TransferenciasToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.AjustesToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ArchivosMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReversiónDeLibroToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ComprasToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.VentasToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.EliminarPropuestasDeAsientosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GeneraciónDeAsientosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReversiónDeAsientosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.InformesMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PermisosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ComprasToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.VentasToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.CostosDeVentasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CobrosAClientesToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.DevolucionesDeVentasToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.BancosToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.DepósitosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ChequesToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.PagosAProveedoresToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.DevolucionesDeComprasToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.OrdenDeProducciónToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AjustesToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.TransferenciasToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ProducciónMataderoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ControlDeCuentaContableToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ClientesToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ProveedoresToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ProductosToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.TipoDeComprobanteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TipoDeGastoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TipoDeCréditoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TipoDeDébitoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PropuestasDeAsientosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MovimientosMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AcercaDeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContenidoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConfiguracionMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConfiguraciónToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SistemaToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.BackupToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MadreToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MigraciónToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CambiarDeEmpresaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SalirToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Logo = New System.Windows.Forms.ToolStripMenuItem()
        Me.MetroLink1 = New MetroFramework.Controls.MetroLink()
        Me.MetroLink4 = New MetroFramework.Controls.MetroLink()
        Me.MetroLink2 = New MetroFramework.Controls.MetroLink()
        Me.MetroLabel1 = New MetroFramework.Controls.MetroLabel()
        Me.Elrivo = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.MenuLateral.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuLateral
        '
        Me.MenuLateral.BackColor = System.Drawing.Color.Transparent
        Me.MenuLateral.BackgroundImage = CType(resources.GetObject("MenuLateral.BackgroundImage"), System.Drawing.Image)
        Me.MenuLateral.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MenuLateral.Dock = System.Windows.Forms.DockStyle.Left
        Me.MenuLateral.Font = New System.Drawing.Font("Calibri", 10.0!)
        Me.MenuLateral.GripStyle = System.Windows.Forms.ToolStripGripStyle.Visible
        Me.MenuLateral.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem2, Me.ArchivosMenuItem, Me.InformesMenuItem, Me.MovimientosMenuItem, Me.ConfiguracionMenuItem, Me.Logo})
        Me.MenuLateral.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.VerticalStackWithOverflow
        Me.MenuLateral.Location = New System.Drawing.Point(0, 60)
        Me.MenuLateral.Name = "MenuLateral"
        Me.MenuLateral.Padding = New System.Windows.Forms.Padding(3, 2, 0, 0)
        Me.MenuLateral.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.MenuLateral.Size = New System.Drawing.Size(214, 482)
        Me.MenuLateral.TabIndex = 301
        Me.MenuLateral.Text = "MenuStrip1"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ComprasToolStripMenuItem, Me.VentasToolStripMenuItem, Me.CobrosAClientesToolStripMenuItem, Me.DevolucionesDeVentasToolStripMenuItem, Me.BancosToolStripMenuItem, Me.PagosAProveedoresToolStripMenuItem, Me.DevolucionesDeComprasToolStripMenuItem, Me.LiquidaciónDeSalarioToolStripMenuItem, Me.LiquidaciónDeSueldoToolStripMenuItem1, Me.TransferenciasToolStripMenuItem1, Me.AjustesToolStripMenuItem1})
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Padding = New System.Windows.Forms.Padding(0, 15, 0, 15)
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(207, 51)
        Me.ToolStripMenuItem2.Text = "Movimientos"
        '
        'ComprasToolStripMenuItem
        '
        Me.ComprasToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StockToolStripMenuItem, Me.ProveedoresToolStripMenuItem1})
        Me.ComprasToolStripMenuItem.Name = "ComprasToolStripMenuItem"
        Me.ComprasToolStripMenuItem.Size = New System.Drawing.Size(219, 22)
        Me.ComprasToolStripMenuItem.Text = "Compras"
        '
        'StockToolStripMenuItem
        '
        Me.StockToolStripMenuItem.Name = "StockToolStripMenuItem"
        Me.StockToolStripMenuItem.Size = New System.Drawing.Size(146, 22)
        Me.StockToolStripMenuItem.Text = "Stock"
        '
        'ProveedoresToolStripMenuItem1
        '
        Me.ProveedoresToolStripMenuItem1.Name = "ProveedoresToolStripMenuItem1"
        Me.ProveedoresToolStripMenuItem1.Size = New System.Drawing.Size(146, 22)
        Me.ProveedoresToolStripMenuItem1.Text = "Proveedores"
        '
        'VentasToolStripMenuItem
        '
        Me.VentasToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StockToolStripMenuItem1, Me.ClientesToolStripMenuItem1, Me.CostosToolStripMenuItem})
        Me.VentasToolStripMenuItem.Name = "VentasToolStripMenuItem"
        Me.VentasToolStripMenuItem.Size = New System.Drawing.Size(219, 22)
        Me.VentasToolStripMenuItem.Text = "Ventas"
        '
        'StockToolStripMenuItem1
        '
        Me.StockToolStripMenuItem1.Name = "StockToolStripMenuItem1"
        Me.StockToolStripMenuItem1.Size = New System.Drawing.Size(120, 22)
        Me.StockToolStripMenuItem1.Text = "Stock"
        '
        'ClientesToolStripMenuItem1
        '
        Me.ClientesToolStripMenuItem1.Name = "ClientesToolStripMenuItem1"
        Me.ClientesToolStripMenuItem1.Size = New System.Drawing.Size(120, 22)
        Me.ClientesToolStripMenuItem1.Text = "Clientes"
        '
        'CostosToolStripMenuItem
        '
        Me.CostosToolStripMenuItem.Name = "CostosToolStripMenuItem"
        Me.CostosToolStripMenuItem.Size = New System.Drawing.Size(120, 22)
        Me.CostosToolStripMenuItem.Text = "Costos"
        '
        'CobrosAClientesToolStripMenuItem
        '
        Me.CobrosAClientesToolStripMenuItem.Name = "CobrosAClientesToolStripMenuItem"
        Me.CobrosAClientesToolStripMenuItem.Size = New System.Drawing.Size(219, 22)
        Me.CobrosAClientesToolStripMenuItem.Text = "Cobros a Clientes"
        '
        'DevolucionesDeVentasToolStripMenuItem
        '
        Me.DevolucionesDeVentasToolStripMenuItem.Name = "DevolucionesDeVentasToolStripMenuItem"
        Me.DevolucionesDeVentasToolStripMenuItem.Size = New System.Drawing.Size(219, 22)
        Me.DevolucionesDeVentasToolStripMenuItem.Text = "Devoluciones de Ventas"
        '
        'BancosToolStripMenuItem
        '
        Me.BancosToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DepositosToolStripMenuItem, Me.ChequesToolStripMenuItem})
        Me.BancosToolStripMenuItem.Name = "BancosToolStripMenuItem"
        Me.BancosToolStripMenuItem.Size = New System.Drawing.Size(219, 22)
        Me.BancosToolStripMenuItem.Text = "Bancos"
        '
        'DepositosToolStripMenuItem
        '
        Me.DepositosToolStripMenuItem.Name = "DepositosToolStripMenuItem"
        Me.DepositosToolStripMenuItem.Size = New System.Drawing.Size(131, 22)
        Me.DepositosToolStripMenuItem.Text = "Depositos"
        '
        'ChequesToolStripMenuItem
        '
        Me.ChequesToolStripMenuItem.Name = "ChequesToolStripMenuItem"
        Me.ChequesToolStripMenuItem.Size = New System.Drawing.Size(131, 22)
        Me.ChequesToolStripMenuItem.Text = "Cheques"
        '
        'PagosAProveedoresToolStripMenuItem
        '
        Me.PagosAProveedoresToolStripMenuItem.Name = "PagosAProveedoresToolStripMenuItem"
        Me.PagosAProveedoresToolStripMenuItem.Size = New System.Drawing.Size(219, 22)
        Me.PagosAProveedoresToolStripMenuItem.Text = "Pagos a Proveedores"
        '
        'DevolucionesDeComprasToolStripMenuItem
        '
        Me.DevolucionesDeComprasToolStripMenuItem.Name = "DevolucionesDeComprasToolStripMenuItem"
        Me.DevolucionesDeComprasToolStripMenuItem.Size = New System.Drawing.Size(219, 22)
        Me.DevolucionesDeComprasToolStripMenuItem.Text = "Devoluciones de Compras"
        '
        'LiquidaciónDeSalarioToolStripMenuItem
        '
        Me.LiquidaciónDeSalarioToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AcreditaciónDeAnticipoToolStripMenuItem, Me.LiquidaciónDeAnticipoToolStripMenuItem, Me.ProvisiónDeSueldoToolStripMenuItem})
        Me.LiquidaciónDeSalarioToolStripMenuItem.Name = "LiquidaciónDeSalarioToolStripMenuItem"
        Me.LiquidaciónDeSalarioToolStripMenuItem.Size = New System.Drawing.Size(219, 22)
        Me.LiquidaciónDeSalarioToolStripMenuItem.Text = "Liquidación de Salario"
        '
        'AcreditaciónDeAnticipoToolStripMenuItem
        '
        Me.AcreditaciónDeAnticipoToolStripMenuItem.Name = "AcreditaciónDeAnticipoToolStripMenuItem"
        Me.AcreditaciónDeAnticipoToolStripMenuItem.Size = New System.Drawing.Size(213, 22)
        Me.AcreditaciónDeAnticipoToolStripMenuItem.Text = "Acreditación de Anticipo"
        '
        'LiquidaciónDeAnticipoToolStripMenuItem
        '
        Me.LiquidaciónDeAnticipoToolStripMenuItem.Name = "LiquidaciónDeAnticipoToolStripMenuItem"
        Me.LiquidaciónDeAnticipoToolStripMenuItem.Size = New System.Drawing.Size(213, 22)
        Me.LiquidaciónDeAnticipoToolStripMenuItem.Text = "Liquidación de Anticipo"
        '
        'ProvisiónDeSueldoToolStripMenuItem
        '
        Me.ProvisiónDeSueldoToolStripMenuItem.Name = "ProvisiónDeSueldoToolStripMenuItem"
        Me.ProvisiónDeSueldoToolStripMenuItem.Size = New System.Drawing.Size(213, 22)
        Me.ProvisiónDeSueldoToolStripMenuItem.Text = "Provisión de Sueldo"
        '
        'LiquidaciónDeSueldoToolStripMenuItem1
        '
        Me.LiquidaciónDeSueldoToolStripMenuItem1.Name = "LiquidaciónDeSueldoToolStripMenuItem1"
        Me.LiquidaciónDeSueldoToolStripMenuItem1.Size = New System.Drawing.Size(219, 22)
        Me.LiquidaciónDeSueldoToolStripMenuItem1.Text = "Liquidación de Sueldo"
        '
        'TransferenciasToolStripMenuItem1
        '
        Me.TransferenciasToolStripMenuItem1.Name = "TransferenciasToolStripMenuItem1"
        Me.TransferenciasToolStripMenuItem1.Size = New System.Drawing.Size(219, 22)
        Me.TransferenciasToolStripMenuItem1.Text = "Transferencias"
        '
        'AjustesToolStripMenuItem1
        '
        Me.AjustesToolStripMenuItem1.Name = "AjustesToolStripMenuItem1"
        Me.AjustesToolStripMenuItem1.Size = New System.Drawing.Size(219, 22)
        Me.AjustesToolStripMenuItem1.Text = "Ajustes"
        '
        'ArchivosMenuItem
        '
        Me.ArchivosMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ReversiónDeLibroToolStripMenuItem, Me.EliminarPropuestasDeAsientosToolStripMenuItem, Me.GeneraciónDeAsientosToolStripMenuItem, Me.ReversiónDeAsientosToolStripMenuItem})
        Me.ArchivosMenuItem.Name = "ArchivosMenuItem"
        Me.ArchivosMenuItem.Padding = New System.Windows.Forms.Padding(0, 15, 0, 15)
        Me.ArchivosMenuItem.Size = New System.Drawing.Size(207, 51)
        Me.ArchivosMenuItem.Text = "Procesos"
        '
        'ReversiónDeLibroToolStripMenuItem
        '
        Me.ReversiónDeLibroToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ComprasToolStripMenuItem1, Me.VentasToolStripMenuItem1})
        Me.ReversiónDeLibroToolStripMenuItem.Name = "ReversiónDeLibroToolStripMenuItem"
        Me.ReversiónDeLibroToolStripMenuItem.Size = New System.Drawing.Size(254, 22)
        Me.ReversiónDeLibroToolStripMenuItem.Text = "Reversión de Libro"
        '
        'ComprasToolStripMenuItem1
        '
        Me.ComprasToolStripMenuItem1.Name = "ComprasToolStripMenuItem1"
        Me.ComprasToolStripMenuItem1.Size = New System.Drawing.Size(125, 22)
        Me.ComprasToolStripMenuItem1.Text = "Compras"
        '
        'VentasToolStripMenuItem1
        '
        Me.VentasToolStripMenuItem1.Name = "VentasToolStripMenuItem1"
        Me.VentasToolStripMenuItem1.Size = New System.Drawing.Size(125, 22)
        Me.VentasToolStripMenuItem1.Text = "Ventas"
        '
        'EliminarPropuestasDeAsientosToolStripMenuItem
        '
        Me.EliminarPropuestasDeAsientosToolStripMenuItem.Name = "EliminarPropuestasDeAsientosToolStripMenuItem"
        Me.EliminarPropuestasDeAsientosToolStripMenuItem.Size = New System.Drawing.Size(254, 22)
        Me.EliminarPropuestasDeAsientosToolStripMenuItem.Text = "Eliminar Propuestas de Asientos"
        '
        'GeneraciónDeAsientosToolStripMenuItem
        '
        Me.GeneraciónDeAsientosToolStripMenuItem.Name = "GeneraciónDeAsientosToolStripMenuItem"
        Me.GeneraciónDeAsientosToolStripMenuItem.Size = New System.Drawing.Size(254, 22)
        Me.GeneraciónDeAsientosToolStripMenuItem.Text = "Generación de Asientos"
        '
        'ReversiónDeAsientosToolStripMenuItem
        '
        Me.ReversiónDeAsientosToolStripMenuItem.Name = "ReversiónDeAsientosToolStripMenuItem"
        Me.ReversiónDeAsientosToolStripMenuItem.Size = New System.Drawing.Size(254, 22)
        Me.ReversiónDeAsientosToolStripMenuItem.Text = "Reversión de Asientos"
        '
        'InformesMenuItem
        '
        Me.InformesMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.PermisosToolStripMenuItem, Me.ControlDeCuentaContableToolStripMenuItem, Me.PropuestasDeAsientosToolStripMenuItem})
        Me.InformesMenuItem.Name = "InformesMenuItem"
        Me.InformesMenuItem.Padding = New System.Windows.Forms.Padding(0, 15, 0, 15)
        Me.InformesMenuItem.Size = New System.Drawing.Size(207, 51)
        Me.InformesMenuItem.Text = "Informes"
        '
        'PermisosToolStripMenuItem
        '
        Me.PermisosToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ComprasToolStripMenuItem2, Me.VentasToolStripMenuItem2, Me.CostosDeVentasToolStripMenuItem, Me.CobrosAClientesToolStripMenuItem1, Me.DevolucionesDeVentasToolStripMenuItem1, Me.BancosToolStripMenuItem1, Me.PagosAProveedoresToolStripMenuItem1, Me.DevolucionesDeComprasToolStripMenuItem1, Me.OrdenDeProducciónToolStripMenuItem, Me.AjustesToolStripMenuItem2, Me.TransferenciasToolStripMenuItem2, Me.ProducciónMataderoToolStripMenuItem})
        Me.PermisosToolStripMenuItem.Name = "PermisosToolStripMenuItem"
        Me.PermisosToolStripMenuItem.Size = New System.Drawing.Size(230, 22)
        Me.PermisosToolStripMenuItem.Text = "Control de Movimientos"
        '
        'ComprasToolStripMenuItem2
        '
        Me.ComprasToolStripMenuItem2.Name = "ComprasToolStripMenuItem2"
        Me.ComprasToolStripMenuItem2.Size = New System.Drawing.Size(219, 22)
        Me.ComprasToolStripMenuItem2.Text = "Compras"
        '
        'VentasToolStripMenuItem2
        '
        Me.VentasToolStripMenuItem2.Name = "VentasToolStripMenuItem2"
        Me.VentasToolStripMenuItem2.Size = New System.Drawing.Size(219, 22)
        Me.VentasToolStripMenuItem2.Text = "Ventas"
        '
        'CostosDeVentasToolStripMenuItem
        '
        Me.CostosDeVentasToolStripMenuItem.Name = "CostosDeVentasToolStripMenuItem"
        Me.CostosDeVentasToolStripMenuItem.Size = New System.Drawing.Size(219, 22)
        Me.CostosDeVentasToolStripMenuItem.Text = "Costos de Ventas"
        '
        'CobrosAClientesToolStripMenuItem1
        '
        Me.CobrosAClientesToolStripMenuItem1.Name = "CobrosAClientesToolStripMenuItem1"
        Me.CobrosAClientesToolStripMenuItem1.Size = New System.Drawing.Size(219, 22)
        Me.CobrosAClientesToolStripMenuItem1.Text = "Cobros a Clientes"
        '
        'DevolucionesDeVentasToolStripMenuItem1
        '
        Me.DevolucionesDeVentasToolStripMenuItem1.Name = "DevolucionesDeVentasToolStripMenuItem1"
        Me.DevolucionesDeVentasToolStripMenuItem1.Size = New System.Drawing.Size(219, 22)
        Me.DevolucionesDeVentasToolStripMenuItem1.Text = "Devoluciones de Ventas"
        '
        'BancosToolStripMenuItem1
        '
        Me.BancosToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DepósitosToolStripMenuItem, Me.ChequesToolStripMenuItem1})
        Me.BancosToolStripMenuItem1.Name = "BancosToolStripMenuItem1"
        Me.BancosToolStripMenuItem1.Size = New System.Drawing.Size(219, 22)
        Me.BancosToolStripMenuItem1.Text = "Bancos"
        '
        'DepósitosToolStripMenuItem
        '
        Me.DepósitosToolStripMenuItem.Name = "DepósitosToolStripMenuItem"
        Me.DepósitosToolStripMenuItem.Size = New System.Drawing.Size(131, 22)
        Me.DepósitosToolStripMenuItem.Text = "Depósitos"
        '
        'ChequesToolStripMenuItem1
        '
        Me.ChequesToolStripMenuItem1.Name = "ChequesToolStripMenuItem1"
        Me.ChequesToolStripMenuItem1.Size = New System.Drawing.Size(131, 22)
        Me.ChequesToolStripMenuItem1.Text = "Cheques"
        '
        'PagosAProveedoresToolStripMenuItem1
        '
        Me.PagosAProveedoresToolStripMenuItem1.Name = "PagosAProveedoresToolStripMenuItem1"
        Me.PagosAProveedoresToolStripMenuItem1.Size = New System.Drawing.Size(219, 22)
        Me.PagosAProveedoresToolStripMenuItem1.Text = "Pagos a Proveedores"
        '
        'DevolucionesDeComprasToolStripMenuItem1
        '
        Me.DevolucionesDeComprasToolStripMenuItem1.Name = "DevolucionesDeComprasToolStripMenuItem1"
        Me.DevolucionesDeComprasToolStripMenuItem1.Size = New System.Drawing.Size(219, 22)
        Me.DevolucionesDeComprasToolStripMenuItem1.Text = "Devoluciones de Compras"
        '
        'OrdenDeProducciónToolStripMenuItem
        '
        Me.OrdenDeProducciónToolStripMenuItem.Name = "OrdenDeProducciónToolStripMenuItem"
        Me.OrdenDeProducciónToolStripMenuItem.Size = New System.Drawing.Size(219, 22)
        Me.OrdenDeProducciónToolStripMenuItem.Text = "Orden de Producción "
        '
        'AjustesToolStripMenuItem2
        '
        Me.AjustesToolStripMenuItem2.Name = "AjustesToolStripMenuItem2"
        Me.AjustesToolStripMenuItem2.Size = New System.Drawing.Size(219, 22)
        Me.AjustesToolStripMenuItem2.Text = "Ajustes"
        '
        'TransferenciasToolStripMenuItem2
        '
        Me.TransferenciasToolStripMenuItem2.Name = "TransferenciasToolStripMenuItem2"
        Me.TransferenciasToolStripMenuItem2.Size = New System.Drawing.Size(219, 22)
        Me.TransferenciasToolStripMenuItem2.Text = "Transferencias"
        '
        'ProducciónMataderoToolStripMenuItem
        '
        Me.ProducciónMataderoToolStripMenuItem.Name = "ProducciónMataderoToolStripMenuItem"
        Me.ProducciónMataderoToolStripMenuItem.Size = New System.Drawing.Size(219, 22)
        Me.ProducciónMataderoToolStripMenuItem.Text = "Producción Matadero"
        '
        'ControlDeCuentaContableToolStripMenuItem
        '
        Me.ControlDeCuentaContableToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ClientesToolStripMenuItem2, Me.ProveedoresToolStripMenuItem2, Me.ProductosToolStripMenuItem1, Me.TipoDeComprobanteToolStripMenuItem, Me.TipoDeGastoToolStripMenuItem, Me.TipoDeCréditoToolStripMenuItem, Me.TipoDeDébitoToolStripMenuItem})
        Me.ControlDeCuentaContableToolStripMenuItem.Name = "ControlDeCuentaContableToolStripMenuItem"
        Me.ControlDeCuentaContableToolStripMenuItem.Size = New System.Drawing.Size(230, 22)
        Me.ControlDeCuentaContableToolStripMenuItem.Text = "Control de Cuenta Contable"
        '
        'ClientesToolStripMenuItem2
        '
        Me.ClientesToolStripMenuItem2.Name = "ClientesToolStripMenuItem2"
        Me.ClientesToolStripMenuItem2.Size = New System.Drawing.Size(197, 22)
        Me.ClientesToolStripMenuItem2.Text = "Clientes"
        '
        'ProveedoresToolStripMenuItem2
        '
        Me.ProveedoresToolStripMenuItem2.Name = "ProveedoresToolStripMenuItem2"
        Me.ProveedoresToolStripMenuItem2.Size = New System.Drawing.Size(197, 22)
        Me.ProveedoresToolStripMenuItem2.Text = "Proveedores"
        '
        'ProductosToolStripMenuItem1
        '
        Me.ProductosToolStripMenuItem1.Name = "ProductosToolStripMenuItem1"
        Me.ProductosToolStripMenuItem1.Size = New System.Drawing.Size(197, 22)
        Me.ProductosToolStripMenuItem1.Text = "Productos"
        '
        'TipoDeComprobanteToolStripMenuItem
        '
        Me.TipoDeComprobanteToolStripMenuItem.Name = "TipoDeComprobanteToolStripMenuItem"
        Me.TipoDeComprobanteToolStripMenuItem.Size = New System.Drawing.Size(197, 22)
        Me.TipoDeComprobanteToolStripMenuItem.Text = "Tipo de Comprobante"
        '
        'TipoDeGastoToolStripMenuItem
        '
        Me.TipoDeGastoToolStripMenuItem.Name = "TipoDeGastoToolStripMenuItem"
        Me.TipoDeGastoToolStripMenuItem.Size = New System.Drawing.Size(197, 22)
        Me.TipoDeGastoToolStripMenuItem.Text = "Tipo de Gasto"
        '
        'TipoDeCréditoToolStripMenuItem
        '
        Me.TipoDeCréditoToolStripMenuItem.Name = "TipoDeCréditoToolStripMenuItem"
        Me.TipoDeCréditoToolStripMenuItem.Size = New System.Drawing.Size(197, 22)
        Me.TipoDeCréditoToolStripMenuItem.Text = "Tipo de Crédito"
        '
        'TipoDeDébitoToolStripMenuItem
        '
        Me.TipoDeDébitoToolStripMenuItem.Name = "TipoDeDébitoToolStripMenuItem"
        Me.TipoDeDébitoToolStripMenuItem.Size = New System.Drawing.Size(197, 22)
        Me.TipoDeDébitoToolStripMenuItem.Text = "Tipo de Débito"
        '
        'PropuestasDeAsientosToolStripMenuItem
        '
        Me.PropuestasDeAsientosToolStripMenuItem.Name = "PropuestasDeAsientosToolStripMenuItem"
        Me.PropuestasDeAsientosToolStripMenuItem.Size = New System.Drawing.Size(230, 22)
        Me.PropuestasDeAsientosToolStripMenuItem.Text = "Propuestas de Asientos"
        '
        'MovimientosMenuItem
        '
        Me.MovimientosMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AcercaDeToolStripMenuItem, Me.ContenidoToolStripMenuItem})
        Me.MovimientosMenuItem.Name = "MovimientosMenuItem"
        Me.MovimientosMenuItem.Padding = New System.Windows.Forms.Padding(0, 15, 0, 15)
        Me.MovimientosMenuItem.Size = New System.Drawing.Size(207, 51)
        Me.MovimientosMenuItem.Text = "Ayuda"
        Me.MovimientosMenuItem.Visible = False
        '
        'AcercaDeToolStripMenuItem
        '
        Me.AcercaDeToolStripMenuItem.Name = "AcercaDeToolStripMenuItem"
        Me.AcercaDeToolStripMenuItem.Size = New System.Drawing.Size(144, 22)
        Me.AcercaDeToolStripMenuItem.Text = "Acerca de..."
        '
        'ContenidoToolStripMenuItem
        '
        Me.ContenidoToolStripMenuItem.Name = "ContenidoToolStripMenuItem"
        Me.ContenidoToolStripMenuItem.Size = New System.Drawing.Size(144, 22)
        Me.ContenidoToolStripMenuItem.Text = "Contenido"
        '
        'ConfiguracionMenuItem
        '
        Me.ConfiguracionMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ConfiguraciónToolStripMenuItem, Me.MadreToolStripMenuItem, Me.MigraciónToolStripMenuItem, Me.CambiarDeEmpresaToolStripMenuItem, Me.SalirToolStripMenuItem})
        Me.ConfiguracionMenuItem.Name = "ConfiguracionMenuItem"
        Me.ConfiguracionMenuItem.Padding = New System.Windows.Forms.Padding(0, 15, 0, 15)
        Me.ConfiguracionMenuItem.Size = New System.Drawing.Size(207, 51)
        Me.ConfiguracionMenuItem.Text = "Seguridad"
        '
        'ConfiguraciónToolStripMenuItem
        '
        Me.ConfiguraciónToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SistemaToolStripMenuItem1, Me.BackupToolStripMenuItem})
        Me.ConfiguraciónToolStripMenuItem.Name = "ConfiguraciónToolStripMenuItem"
        Me.ConfiguraciónToolStripMenuItem.Size = New System.Drawing.Size(192, 22)
        Me.ConfiguraciónToolStripMenuItem.Text = "Configuración"
        '
        'SistemaToolStripMenuItem1
        '
        Me.SistemaToolStripMenuItem1.Name = "SistemaToolStripMenuItem1"
        Me.SistemaToolStripMenuItem1.Size = New System.Drawing.Size(213, 22)
        Me.SistemaToolStripMenuItem1.Text = "Sistema"
        '
        'BackupToolStripMenuItem
        '
        Me.BackupToolStripMenuItem.Name = "BackupToolStripMenuItem"
        Me.BackupToolStripMenuItem.Size = New System.Drawing.Size(213, 22)
        Me.BackupToolStripMenuItem.Text = "Verificar Actualizaciones"
        '
        'MadreToolStripMenuItem
        '
        Me.MadreToolStripMenuItem.Name = "MadreToolStripMenuItem"
        Me.MadreToolStripMenuItem.Size = New System.Drawing.Size(192, 22)
        Me.MadreToolStripMenuItem.Text = "Madre"
        '
        'MigraciónToolStripMenuItem
        '
        Me.MigraciónToolStripMenuItem.Name = "MigraciónToolStripMenuItem"
        Me.MigraciónToolStripMenuItem.Size = New System.Drawing.Size(192, 22)
        Me.MigraciónToolStripMenuItem.Text = "Módulos"
        '
        'CambiarDeEmpresaToolStripMenuItem
        '
        Me.CambiarDeEmpresaToolStripMenuItem.Name = "CambiarDeEmpresaToolStripMenuItem"
        Me.CambiarDeEmpresaToolStripMenuItem.Size = New System.Drawing.Size(192, 22)
        Me.CambiarDeEmpresaToolStripMenuItem.Text = "Cambiar de Empresa"
        '
        'SalirToolStripMenuItem
        '
        Me.SalirToolStripMenuItem.Name = "SalirToolStripMenuItem"
        Me.SalirToolStripMenuItem.Size = New System.Drawing.Size(192, 22)
        Me.SalirToolStripMenuItem.Text = "Salir"
        '
        'Logo
        '
        Me.Logo.AutoSize = False
        Me.Logo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.Logo.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.Logo.Enabled = False
        Me.Logo.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.Logo.Margin = New System.Windows.Forms.Padding(0, 170, 0, 0)
        Me.Logo.Name = "Logo"
        Me.Logo.ShowShortcutKeys = False
        Me.Logo.Size = New System.Drawing.Size(211, 100)
        Me.Logo.Text = "                                                                                                        "
        '
        'MetroLink1
        '
        Me.MetroLink1.BackColor = System.Drawing.Color.Transparent
        Me.MetroLink1.BackgroundImage = CType(resources.GetObject("MetroLink1.BackgroundImage"), System.Drawing.Image)
        Me.MetroLink1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.MetroLink1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.MetroLink1.Location = New System.Drawing.Point(1024, 10)
        Me.MetroLink1.Name = "MetroLink1"
        Me.MetroLink1.Size = New System.Drawing.Size(142, 44)
        Me.MetroLink1.TabIndex = 306
        Me.MetroLink1.Text = "PC 001"
        Me.MetroLink1.UseSelectable = True
        '
        'MetroLink4
        '
        Me.MetroLink4.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MetroLink4.AutoSize = True
        Me.MetroLink4.BackColor = System.Drawing.Color.Transparent
        Me.MetroLink4.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.MetroLink4.FontSize = MetroFramework.MetroLinkSize.Tall
        Me.MetroLink4.FontWeight = MetroFramework.MetroLinkWeight.Regular
        Me.MetroLink4.ForeColor = System.Drawing.SystemColors.Desktop
        Me.MetroLink4.Location = New System.Drawing.Point(6, 10)
        Me.MetroLink4.Name = "MetroLink4"
        Me.MetroLink4.Size = New System.Drawing.Size(211, 45)
        Me.MetroLink4.TabIndex = 308
        Me.MetroLink4.Text = "Empresa"
        Me.MetroLink4.UseCustomBackColor = True
        Me.MetroLink4.UseCustomForeColor = True
        Me.MetroLink4.UseSelectable = True
        '
        'MetroLink2
        '
        Me.MetroLink2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MetroLink2.BackColor = System.Drawing.Color.Transparent
        Me.MetroLink2.BackgroundImage = CType(resources.GetObject("MetroLink2.BackgroundImage"), System.Drawing.Image)
        Me.MetroLink2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.MetroLink2.ForeColor = System.Drawing.Color.AliceBlue
        Me.MetroLink2.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.MetroLink2.Location = New System.Drawing.Point(782, 10)
        Me.MetroLink2.Name = "MetroLink2"
        Me.MetroLink2.Size = New System.Drawing.Size(193, 43)
        Me.MetroLink2.TabIndex = 307
        Me.MetroLink2.Text = "Sucursal"
        Me.MetroLink2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.MetroLink2.UseSelectable = True
        '
        'MetroLabel1
        '
        Me.MetroLabel1.AutoSize = True
        Me.MetroLabel1.BackColor = System.Drawing.Color.Transparent
        Me.MetroLabel1.ForeColor = System.Drawing.SystemColors.InactiveCaptionText
        Me.MetroLabel1.Location = New System.Drawing.Point(448, 22)
        Me.MetroLabel1.Name = "MetroLabel1"
        Me.MetroLabel1.Size = New System.Drawing.Size(257, 19)
        Me.MetroLabel1.TabIndex = 305
        Me.MetroLabel1.Text = "Elrivo - Stock - Version : 31.12.2018.1545"
        '
        'Elrivo
        '
        Me.Elrivo.Icon = CType(resources.GetObject("Elrivo.Icon"), System.Drawing.Icon)
        Me.Elrivo.Text = "Elrivo"
        Me.Elrivo.Visible = True
        '
        'MDIIntegracion2
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(1210, 542)
        Me.ControlBox = False
        Me.Controls.Add(Me.MetroLink1)
        Me.Controls.Add(Me.MetroLink4)
        Me.Controls.Add(Me.MetroLink2)
        Me.Controls.Add(Me.MetroLabel1)
        Me.Controls.Add(Me.MenuLateral)
        Me.DisplayHeader = False
        Me.IsMdiContainer = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "MDIIntegracion2"
        Me.Padding = New System.Windows.Forms.Padding(0, 60, 0, 0)
        Me.TransparencyKey = System.Drawing.Color.Empty
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.MenuLateral.ResumeLayout(False)
        Me.MenuLateral.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuLateral As MenuStrip
    Friend WithEvents ArchivosMenuItem As ToolStripMenuItem
    Friend WithEvents InformesMenuItem As ToolStripMenuItem
    Friend WithEvents PermisosToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As ToolStripMenuItem
    Friend WithEvents MovimientosMenuItem As ToolStripMenuItem
    Friend WithEvents AcercaDeToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ContenidoToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ConfiguracionMenuItem As ToolStripMenuItem
    Friend WithEvents ConfiguraciónToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SistemaToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents BackupToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MadreToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MigraciónToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CambiarDeEmpresaToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SalirToolStripMenuItem As ToolStripMenuItem
    Private WithEvents Logo As ToolStripMenuItem
    Friend WithEvents MetroLink1 As MetroFramework.Controls.MetroLink
    Friend WithEvents MetroLink4 As MetroFramework.Controls.MetroLink
    Friend WithEvents MetroLink2 As MetroFramework.Controls.MetroLink
    Friend WithEvents MetroLabel1 As MetroFramework.Controls.MetroLabel
    Friend WithEvents ComprasToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents StockToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ProveedoresToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents VentasToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents StockToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents ClientesToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents CostosToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CobrosAClientesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DevolucionesDeVentasToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents BancosToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DepositosToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ChequesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PagosAProveedoresToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DevolucionesDeComprasToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents LiquidaciónDeSalarioToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AcreditaciónDeAnticipoToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents LiquidaciónDeAnticipoToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ProvisiónDeSueldoToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents LiquidaciónDeSueldoToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents TransferenciasToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents AjustesToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents ReversiónDeLibroToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ComprasToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents VentasToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents EliminarPropuestasDeAsientosToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents GeneraciónDeAsientosToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ReversiónDeAsientosToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ComprasToolStripMenuItem2 As ToolStripMenuItem
    Friend WithEvents VentasToolStripMenuItem2 As ToolStripMenuItem
    Friend WithEvents CostosDeVentasToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CobrosAClientesToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents DevolucionesDeVentasToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents BancosToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents PagosAProveedoresToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents DevolucionesDeComprasToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents OrdenDeProducciónToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AjustesToolStripMenuItem2 As ToolStripMenuItem
    Friend WithEvents TransferenciasToolStripMenuItem2 As ToolStripMenuItem
    Friend WithEvents ProducciónMataderoToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DepósitosToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ChequesToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents ControlDeCuentaContableToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ClientesToolStripMenuItem2 As ToolStripMenuItem
    Friend WithEvents ProveedoresToolStripMenuItem2 As ToolStripMenuItem
    Friend WithEvents ProductosToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents TipoDeComprobanteToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TipoDeGastoToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TipoDeCréditoToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TipoDeDébitoToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PropuestasDeAsientosToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Elrivo As NotifyIcon
End Class
End Namespace
