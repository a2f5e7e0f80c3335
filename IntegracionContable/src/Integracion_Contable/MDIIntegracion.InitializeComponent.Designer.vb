Namespace Integracion_Contable
Partial Class MDIIntegracion
    Inherits System.Windows.Forms.Form

    'NOTA: el Diseñador de Windows Forms requiere el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MDIIntegracion))
        Me.TimerOptimizer = New System.Windows.Forms.Timer(Me.components)
        Me.WinPopup1 = New WinPopup.WinPopup()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.tlpMenu = New System.Windows.Forms.TableLayoutPanel()
        Me.lblVersion = New MetroFormCustomControls.CustomControl1()
        Me.lblUsuario = New MetroFormCustomControls.CustomControl1()
        Me.lblDatosSucursal = New MetroFormCustomControls.CustomControl1()
        Me.lblEmpresa = New MetroFormCustomControls.CustomControl1()
        Me.msMenuPrincipal = New System.Windows.Forms.MenuStrip()
        Me.IntegracionContableToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConfiguraciónToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SistemaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.VerificarActualizacionesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MadreToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MódulosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripSeparator()
        Me.CambiarDeEmpresaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SalirToolStripMenuItem = New System.Windows.Forms.ToolStripSeparator()
        Me.SalirToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.MovimientosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ComprasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StockToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LocalesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImportacionesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ProveedoresToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.VentasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StockToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ClientesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.CostosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.CobrosAClientesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DevolucionesDeVentasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.BancosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DepósitosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ChequesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PagosAProveedoresToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DevolucionesDeComprasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.LiquidaciónDeSalarioToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AcreditaciónDeAnticipoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LiquidaciónDeAnticipoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        Me.ProvisionDeSueldoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LiquidaciónDeSueldoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TransferenciasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AjustesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ProcesosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReversiónDelLibroToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ComprasToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.VentasToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.EliminarPropuestasDeAsientosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator()
        Me.GeneraciónDeAsientosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReversiónDeAsientosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.InformesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ControlDeMovimientosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ComprasToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.VentasToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.CostosDeVentasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CobrosAClientesToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.DevolucionesDeVentasToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator10 = New System.Windows.Forms.ToolStripSeparator()
        Me.BancosToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.DepósitosToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ChequesToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.PagosAProveedoresToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.DevolucionesDeComprasToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator11 = New System.Windows.Forms.ToolStripSeparator()
        Me.OrdenDeProducciónToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AjustesToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.TransferenciasToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ProducciónMataderoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ControlDeCuentaContableToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ClientesToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ProveedoresToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ProductosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator12 = New System.Windows.Forms.ToolStripSeparator()
        Me.TipoDeComprobanteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TipoDeGastoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator13 = New System.Windows.Forms.ToolStripSeparator()
        Me.TipoDeCréditoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TipoDeDébitoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.PropuestasDeAsientosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.VentanaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CerrarTodasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OrganizarToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CascadaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MosaicoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HorizontalToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.VerticalToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AyudaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AcercaDeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.VsNetMenuProvider1 = New vbWindowsUI.VSNetMenuProvider(Me.components)
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.Panel2.SuspendLayout()
        Me.tlpMenu.SuspendLayout()
        Me.msMenuPrincipal.SuspendLayout()
        Me.SuspendLayout()
        '
        'TimerOptimizer
        '
        Me.TimerOptimizer.Interval = 2500
        '
        'WinPopup1
        '
        Me.WinPopup1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WinPopup1.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.WinPopup1.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.WinPopup1.Location = New System.Drawing.Point(1150, 459)
        Me.WinPopup1.Name = "WinPopup1"
        Me.WinPopup1.Size = New System.Drawing.Size(230, 100)
        Me.WinPopup1.TabIndex = 2
        Me.WinPopup1.Visible = False
        Me.WinPopup1.WinPopupAutoHide = False
        Me.WinPopup1.WinPopupAutoShow = False
        Me.WinPopup1.WinPopupGosth = False
        Me.WinPopup1.WinPopupGosthSpeed = 25
        '
        'Panel2
        '
        Me.Panel2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel2.BackColor = System.Drawing.SystemColors.Control
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel2.Controls.Add(Me.Label2)
        Me.Panel2.Controls.Add(Me.Label1)
        Me.Panel2.Location = New System.Drawing.Point(1048, 143)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(320, 48)
        Me.Panel2.TabIndex = 298
        Me.Panel2.Visible = False
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(7, 24)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(313, 16)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Label2"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(7, 6)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(313, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Label1"
        '
        'Timer1
        '
        '
        'tlpMenu
        '
        Me.tlpMenu.BackColor = System.Drawing.Color.White
        Me.tlpMenu.ColumnCount = 5
        Me.tlpMenu.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 15.0!))
        Me.tlpMenu.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 42.0!))
        Me.tlpMenu.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.5!))
        Me.tlpMenu.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlpMenu.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 14.0!))
        Me.tlpMenu.Controls.Add(Me.lblVersion, 4, 0)
        Me.tlpMenu.Controls.Add(Me.lblUsuario, 3, 0)
        Me.tlpMenu.Controls.Add(Me.lblDatosSucursal, 2, 0)
        Me.tlpMenu.Controls.Add(Me.lblEmpresa, 0, 0)
        Me.tlpMenu.Controls.Add(Me.msMenuPrincipal, 1, 0)
        Me.tlpMenu.Location = New System.Drawing.Point(0, 0)
        Me.tlpMenu.Name = "tlpMenu"
        Me.tlpMenu.RowCount = 1
        Me.tlpMenu.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpMenu.Size = New System.Drawing.Size(1369, 52)
        Me.tlpMenu.TabIndex = 306
        '
        'lblVersion
        '
        Me.lblVersion.BackColor = System.Drawing.Color.White
        Me.lblVersion.BorderColor = System.Drawing.Color.Empty
        Me.lblVersion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblVersion.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblVersion.Font = New System.Drawing.Font("Yu Gothic", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVersion.ForeColor = System.Drawing.Color.Black
        Me.lblVersion.Location = New System.Drawing.Point(1178, 0)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(188, 52)
        Me.lblVersion.TabIndex = 308
        Me.lblVersion.Text = "Version"
        Me.lblVersion.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblUsuario
        '
        Me.lblUsuario.BackColor = System.Drawing.Color.White
        Me.lblUsuario.BorderColor = System.Drawing.Color.Empty
        Me.lblUsuario.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblUsuario.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblUsuario.Font = New System.Drawing.Font("Yu Gothic", 10.5!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUsuario.ForeColor = System.Drawing.Color.Black
        Me.lblUsuario.Location = New System.Drawing.Point(1007, 0)
        Me.lblUsuario.Name = "lblUsuario"
        Me.lblUsuario.Size = New System.Drawing.Size(165, 52)
        Me.lblUsuario.TabIndex = 308
        Me.lblUsuario.Text = "Usuario"
        Me.lblUsuario.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblDatosSucursal
        '
        Me.lblDatosSucursal.BackColor = System.Drawing.Color.White
        Me.lblDatosSucursal.BorderColor = System.Drawing.Color.Empty
        Me.lblDatosSucursal.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblDatosSucursal.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblDatosSucursal.Font = New System.Drawing.Font("Yu Gothic", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDatosSucursal.ForeColor = System.Drawing.Color.Black
        Me.lblDatosSucursal.Location = New System.Drawing.Point(782, 0)
        Me.lblDatosSucursal.Name = "lblDatosSucursal"
        Me.lblDatosSucursal.Size = New System.Drawing.Size(219, 52)
        Me.lblDatosSucursal.TabIndex = 307
        Me.lblDatosSucursal.Text = "Datos Sucursal"
        Me.lblDatosSucursal.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblEmpresa
        '
        Me.lblEmpresa.BackColor = System.Drawing.Color.White
        Me.lblEmpresa.BorderColor = System.Drawing.Color.Empty
        Me.lblEmpresa.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblEmpresa.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblEmpresa.Font = New System.Drawing.Font("Yu Gothic", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEmpresa.ForeColor = System.Drawing.Color.Black
        Me.lblEmpresa.Location = New System.Drawing.Point(3, 0)
        Me.lblEmpresa.Name = "lblEmpresa"
        Me.lblEmpresa.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblEmpresa.Size = New System.Drawing.Size(199, 52)
        Me.lblEmpresa.TabIndex = 306
        Me.lblEmpresa.Text = "Datos Empresa"
        Me.lblEmpresa.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'msMenuPrincipal
        '
        Me.msMenuPrincipal.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.msMenuPrincipal.BackColor = System.Drawing.Color.White
        Me.msMenuPrincipal.Dock = System.Windows.Forms.DockStyle.None
        Me.msMenuPrincipal.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.IntegracionContableToolStripMenuItem, Me.MovimientosToolStripMenuItem, Me.ProcesosToolStripMenuItem, Me.InformesToolStripMenuItem, Me.VentanaToolStripMenuItem, Me.AyudaToolStripMenuItem})
        Me.msMenuPrincipal.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.msMenuPrincipal.Location = New System.Drawing.Point(205, 0)
        Me.msMenuPrincipal.Name = "msMenuPrincipal"
        Me.msMenuPrincipal.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.msMenuPrincipal.Size = New System.Drawing.Size(574, 52)
        Me.msMenuPrincipal.TabIndex = 299
        Me.msMenuPrincipal.Text = "MenuStrip1"
        '
        'IntegracionContableToolStripMenuItem
        '
        Me.IntegracionContableToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ConfiguraciónToolStripMenuItem, Me.MadreToolStripMenuItem, Me.MódulosToolStripMenuItem, Me.ToolStripMenuItem3, Me.CambiarDeEmpresaToolStripMenuItem, Me.SalirToolStripMenuItem, Me.SalirToolStripMenuItem1})
        Me.IntegracionContableToolStripMenuItem.Name = "IntegracionContableToolStripMenuItem"
        Me.IntegracionContableToolStripMenuItem.Size = New System.Drawing.Size(130, 48)
        Me.IntegracionContableToolStripMenuItem.Text = "&Integración Contable"
        '
        'ConfiguraciónToolStripMenuItem
        '
        Me.ConfiguraciónToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SistemaToolStripMenuItem, Me.VerificarActualizacionesToolStripMenuItem})
        Me.ConfiguraciónToolStripMenuItem.Image = CType(resources.GetObject("ConfiguraciónToolStripMenuItem.Image"), System.Drawing.Image)
        Me.ConfiguraciónToolStripMenuItem.Name = "ConfiguraciónToolStripMenuItem"
        Me.ConfiguraciónToolStripMenuItem.Size = New System.Drawing.Size(183, 22)
        Me.ConfiguraciónToolStripMenuItem.Text = "Configuración"
        '
        'SistemaToolStripMenuItem
        '
        Me.SistemaToolStripMenuItem.Name = "SistemaToolStripMenuItem"
        Me.SistemaToolStripMenuItem.Size = New System.Drawing.Size(201, 22)
        Me.SistemaToolStripMenuItem.Text = "Sistema"
        '
        'VerificarActualizacionesToolStripMenuItem
        '
        Me.VerificarActualizacionesToolStripMenuItem.Name = "VerificarActualizacionesToolStripMenuItem"
        Me.VerificarActualizacionesToolStripMenuItem.Size = New System.Drawing.Size(201, 22)
        Me.VerificarActualizacionesToolStripMenuItem.Text = "Verificar Actualizaciones"
        '
        'MadreToolStripMenuItem
        '
        Me.MadreToolStripMenuItem.Name = "MadreToolStripMenuItem"
        Me.MadreToolStripMenuItem.Size = New System.Drawing.Size(183, 22)
        Me.MadreToolStripMenuItem.Text = "Madre"
        '
        'MódulosToolStripMenuItem
        '
        Me.MódulosToolStripMenuItem.Name = "MódulosToolStripMenuItem"
        Me.MódulosToolStripMenuItem.Size = New System.Drawing.Size(183, 22)
        Me.MódulosToolStripMenuItem.Text = "Módulos"
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(180, 6)
        '
        'CambiarDeEmpresaToolStripMenuItem
        '
        Me.CambiarDeEmpresaToolStripMenuItem.Name = "CambiarDeEmpresaToolStripMenuItem"
        Me.CambiarDeEmpresaToolStripMenuItem.Size = New System.Drawing.Size(183, 22)
        Me.CambiarDeEmpresaToolStripMenuItem.Text = "Cambiar de Empresa"
        '
        'SalirToolStripMenuItem
        '
        Me.SalirToolStripMenuItem.Name = "SalirToolStripMenuItem"
        Me.SalirToolStripMenuItem.Size = New System.Drawing.Size(180, 6)
        '
        'SalirToolStripMenuItem1
        '
        Me.SalirToolStripMenuItem1.AutoSize = False
        Me.SalirToolStripMenuItem1.Image = CType(resources.GetObject("SalirToolStripMenuItem1.Image"), System.Drawing.Image)
        Me.SalirToolStripMenuItem1.ImageTransparentColor = System.Drawing.Color.White
        Me.SalirToolStripMenuItem1.Name = "SalirToolStripMenuItem1"
        Me.SalirToolStripMenuItem1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.SalirToolStripMenuItem1.Size = New System.Drawing.Size(183, 30)
        Me.SalirToolStripMenuItem1.Text = "Salir"
        '
        'MovimientosToolStripMenuItem
        '
        Me.MovimientosToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ComprasToolStripMenuItem, Me.VentasToolStripMenuItem, Me.ToolStripSeparator1, Me.CobrosAClientesToolStripMenuItem, Me.DevolucionesDeVentasToolStripMenuItem, Me.ToolStripSeparator5, Me.BancosToolStripMenuItem, Me.PagosAProveedoresToolStripMenuItem, Me.DevolucionesDeComprasToolStripMenuItem, Me.ToolStripSeparator6, Me.LiquidaciónDeSalarioToolStripMenuItem, Me.LiquidaciónDeSueldoToolStripMenuItem, Me.TransferenciasToolStripMenuItem, Me.AjustesToolStripMenuItem})
        Me.MovimientosToolStripMenuItem.Name = "MovimientosToolStripMenuItem"
        Me.MovimientosToolStripMenuItem.Size = New System.Drawing.Size(89, 48)
        Me.MovimientosToolStripMenuItem.Text = "&Movimientos"
        '
        'ComprasToolStripMenuItem
        '
        Me.ComprasToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StockToolStripMenuItem, Me.ProveedoresToolStripMenuItem})
        Me.ComprasToolStripMenuItem.Name = "ComprasToolStripMenuItem"
        Me.ComprasToolStripMenuItem.Size = New System.Drawing.Size(212, 22)
        Me.ComprasToolStripMenuItem.Text = "Compras"
        '
        'StockToolStripMenuItem
        '
        Me.StockToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LocalesToolStripMenuItem, Me.ImportacionesToolStripMenuItem})
        Me.StockToolStripMenuItem.Name = "StockToolStripMenuItem"
        Me.StockToolStripMenuItem.Size = New System.Drawing.Size(139, 22)
        Me.StockToolStripMenuItem.Text = "Stock"
        '
        'LocalesToolStripMenuItem
        '
        Me.LocalesToolStripMenuItem.Name = "LocalesToolStripMenuItem"
        Me.LocalesToolStripMenuItem.Size = New System.Drawing.Size(150, 22)
        Me.LocalesToolStripMenuItem.Text = "Locales"
        '
        'ImportacionesToolStripMenuItem
        '
        Me.ImportacionesToolStripMenuItem.Name = "ImportacionesToolStripMenuItem"
        Me.ImportacionesToolStripMenuItem.Size = New System.Drawing.Size(150, 22)
        Me.ImportacionesToolStripMenuItem.Text = "Importaciones"
        '
        'ProveedoresToolStripMenuItem
        '
        Me.ProveedoresToolStripMenuItem.Name = "ProveedoresToolStripMenuItem"
        Me.ProveedoresToolStripMenuItem.Size = New System.Drawing.Size(139, 22)
        Me.ProveedoresToolStripMenuItem.Text = "Proveedores"
        '
        'VentasToolStripMenuItem
        '
        Me.VentasToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StockToolStripMenuItem1, Me.ClientesToolStripMenuItem, Me.ToolStripSeparator7, Me.CostosToolStripMenuItem})
        Me.VentasToolStripMenuItem.Name = "VentasToolStripMenuItem"
        Me.VentasToolStripMenuItem.Size = New System.Drawing.Size(212, 22)
        Me.VentasToolStripMenuItem.Text = "Ventas"
        '
        'StockToolStripMenuItem1
        '
        Me.StockToolStripMenuItem1.Name = "StockToolStripMenuItem1"
        Me.StockToolStripMenuItem1.Size = New System.Drawing.Size(116, 22)
        Me.StockToolStripMenuItem1.Text = "Stock"
        '
        'ClientesToolStripMenuItem
        '
        Me.ClientesToolStripMenuItem.Name = "ClientesToolStripMenuItem"
        Me.ClientesToolStripMenuItem.Size = New System.Drawing.Size(116, 22)
        Me.ClientesToolStripMenuItem.Text = "Clientes"
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(113, 6)
        '
        'CostosToolStripMenuItem
        '
        Me.CostosToolStripMenuItem.Name = "CostosToolStripMenuItem"
        Me.CostosToolStripMenuItem.Size = New System.Drawing.Size(116, 22)
        Me.CostosToolStripMenuItem.Text = "Costos"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(209, 6)
        '
        'CobrosAClientesToolStripMenuItem
        '
        Me.CobrosAClientesToolStripMenuItem.Name = "CobrosAClientesToolStripMenuItem"
        Me.CobrosAClientesToolStripMenuItem.Size = New System.Drawing.Size(212, 22)
        Me.CobrosAClientesToolStripMenuItem.Text = "Cobros a Clientes"
        '
        'DevolucionesDeVentasToolStripMenuItem
        '
        Me.DevolucionesDeVentasToolStripMenuItem.Name = "DevolucionesDeVentasToolStripMenuItem"
        Me.DevolucionesDeVentasToolStripMenuItem.Size = New System.Drawing.Size(212, 22)
        Me.DevolucionesDeVentasToolStripMenuItem.Text = "Devoluciones de Ventas"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(209, 6)
        '
        'BancosToolStripMenuItem
        '
        Me.BancosToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DepósitosToolStripMenuItem, Me.ChequesToolStripMenuItem})
        Me.BancosToolStripMenuItem.Name = "BancosToolStripMenuItem"
        Me.BancosToolStripMenuItem.Size = New System.Drawing.Size(212, 22)
        Me.BancosToolStripMenuItem.Text = "Bancos"
        '
        'DepósitosToolStripMenuItem
        '
        Me.DepósitosToolStripMenuItem.Name = "DepósitosToolStripMenuItem"
        Me.DepósitosToolStripMenuItem.Size = New System.Drawing.Size(126, 22)
        Me.DepósitosToolStripMenuItem.Text = "Depósitos"
        '
        'ChequesToolStripMenuItem
        '
        Me.ChequesToolStripMenuItem.Name = "ChequesToolStripMenuItem"
        Me.ChequesToolStripMenuItem.Size = New System.Drawing.Size(126, 22)
        Me.ChequesToolStripMenuItem.Text = "Cheques"
        '
        'PagosAProveedoresToolStripMenuItem
        '
        Me.PagosAProveedoresToolStripMenuItem.Name = "PagosAProveedoresToolStripMenuItem"
        Me.PagosAProveedoresToolStripMenuItem.Size = New System.Drawing.Size(212, 22)
        Me.PagosAProveedoresToolStripMenuItem.Text = "Pagos a Proveedores"
        '
        'DevolucionesDeComprasToolStripMenuItem
        '
        Me.DevolucionesDeComprasToolStripMenuItem.Name = "DevolucionesDeComprasToolStripMenuItem"
        Me.DevolucionesDeComprasToolStripMenuItem.Size = New System.Drawing.Size(212, 22)
        Me.DevolucionesDeComprasToolStripMenuItem.Text = "Devoluciones de Compras"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(209, 6)
        '
        'LiquidaciónDeSalarioToolStripMenuItem
        '
        Me.LiquidaciónDeSalarioToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AcreditaciónDeAnticipoToolStripMenuItem, Me.LiquidaciónDeAnticipoToolStripMenuItem, Me.ToolStripSeparator8, Me.ProvisionDeSueldoToolStripMenuItem})
        Me.LiquidaciónDeSalarioToolStripMenuItem.Name = "LiquidaciónDeSalarioToolStripMenuItem"
        Me.LiquidaciónDeSalarioToolStripMenuItem.Size = New System.Drawing.Size(212, 22)
        Me.LiquidaciónDeSalarioToolStripMenuItem.Text = "Liquidación de Salario"
        '
        'AcreditaciónDeAnticipoToolStripMenuItem
        '
        Me.AcreditaciónDeAnticipoToolStripMenuItem.Name = "AcreditaciónDeAnticipoToolStripMenuItem"
        Me.AcreditaciónDeAnticipoToolStripMenuItem.Size = New System.Drawing.Size(205, 22)
        Me.AcreditaciónDeAnticipoToolStripMenuItem.Text = "Acreditación de Anticipo"
        '
        'LiquidaciónDeAnticipoToolStripMenuItem
        '
        Me.LiquidaciónDeAnticipoToolStripMenuItem.Name = "LiquidaciónDeAnticipoToolStripMenuItem"
        Me.LiquidaciónDeAnticipoToolStripMenuItem.Size = New System.Drawing.Size(205, 22)
        Me.LiquidaciónDeAnticipoToolStripMenuItem.Text = "Liquidación de Anticipo"
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(202, 6)
        '
        'ProvisionDeSueldoToolStripMenuItem
        '
        Me.ProvisionDeSueldoToolStripMenuItem.Name = "ProvisionDeSueldoToolStripMenuItem"
        Me.ProvisionDeSueldoToolStripMenuItem.Size = New System.Drawing.Size(205, 22)
        Me.ProvisionDeSueldoToolStripMenuItem.Text = "Provision de Sueldo"
        '
        'LiquidaciónDeSueldoToolStripMenuItem
        '
        Me.LiquidaciónDeSueldoToolStripMenuItem.Name = "LiquidaciónDeSueldoToolStripMenuItem"
        Me.LiquidaciónDeSueldoToolStripMenuItem.Size = New System.Drawing.Size(212, 22)
        Me.LiquidaciónDeSueldoToolStripMenuItem.Text = "Liquidación de Sueldo"
        '
        'TransferenciasToolStripMenuItem
        '
        Me.TransferenciasToolStripMenuItem.Name = "TransferenciasToolStripMenuItem"
        Me.TransferenciasToolStripMenuItem.Size = New System.Drawing.Size(212, 22)
        Me.TransferenciasToolStripMenuItem.Text = "Transferencias"
        '
        'AjustesToolStripMenuItem
        '
        Me.AjustesToolStripMenuItem.Name = "AjustesToolStripMenuItem"
        Me.AjustesToolStripMenuItem.Size = New System.Drawing.Size(212, 22)
        Me.AjustesToolStripMenuItem.Text = "Ajustes"
        '
        'ProcesosToolStripMenuItem
        '
        Me.ProcesosToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ReversiónDelLibroToolStripMenuItem, Me.EliminarPropuestasDeAsientosToolStripMenuItem, Me.ToolStripSeparator9, Me.GeneraciónDeAsientosToolStripMenuItem, Me.ReversiónDeAsientosToolStripMenuItem})
        Me.ProcesosToolStripMenuItem.Name = "ProcesosToolStripMenuItem"
        Me.ProcesosToolStripMenuItem.Size = New System.Drawing.Size(66, 48)
        Me.ProcesosToolStripMenuItem.Text = "&Procesos"
        '
        'ReversiónDelLibroToolStripMenuItem
        '
        Me.ReversiónDelLibroToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ComprasToolStripMenuItem1, Me.VentasToolStripMenuItem1})
        Me.ReversiónDelLibroToolStripMenuItem.Name = "ReversiónDelLibroToolStripMenuItem"
        Me.ReversiónDelLibroToolStripMenuItem.Size = New System.Drawing.Size(242, 22)
        Me.ReversiónDelLibroToolStripMenuItem.Text = "Reversión del Libro"
        '
        'ComprasToolStripMenuItem1
        '
        Me.ComprasToolStripMenuItem1.Name = "ComprasToolStripMenuItem1"
        Me.ComprasToolStripMenuItem1.Size = New System.Drawing.Size(122, 22)
        Me.ComprasToolStripMenuItem1.Text = "Compras"
        '
        'VentasToolStripMenuItem1
        '
        Me.VentasToolStripMenuItem1.Name = "VentasToolStripMenuItem1"
        Me.VentasToolStripMenuItem1.Size = New System.Drawing.Size(122, 22)
        Me.VentasToolStripMenuItem1.Text = "Ventas"
        '
        'EliminarPropuestasDeAsientosToolStripMenuItem
        '
        Me.EliminarPropuestasDeAsientosToolStripMenuItem.Name = "EliminarPropuestasDeAsientosToolStripMenuItem"
        Me.EliminarPropuestasDeAsientosToolStripMenuItem.Size = New System.Drawing.Size(242, 22)
        Me.EliminarPropuestasDeAsientosToolStripMenuItem.Text = "Eliminar Propuestas de Asientos"
        '
        'ToolStripSeparator9
        '
        Me.ToolStripSeparator9.Name = "ToolStripSeparator9"
        Me.ToolStripSeparator9.Size = New System.Drawing.Size(239, 6)
        '
        'GeneraciónDeAsientosToolStripMenuItem
        '
        Me.GeneraciónDeAsientosToolStripMenuItem.Name = "GeneraciónDeAsientosToolStripMenuItem"
        Me.GeneraciónDeAsientosToolStripMenuItem.Size = New System.Drawing.Size(242, 22)
        Me.GeneraciónDeAsientosToolStripMenuItem.Text = "Generación de Asientos"
        '
        'ReversiónDeAsientosToolStripMenuItem
        '
        Me.ReversiónDeAsientosToolStripMenuItem.Name = "ReversiónDeAsientosToolStripMenuItem"
        Me.ReversiónDeAsientosToolStripMenuItem.Size = New System.Drawing.Size(242, 22)
        Me.ReversiónDeAsientosToolStripMenuItem.Text = "Reversión de Asientos"
        '
        'InformesToolStripMenuItem
        '
        Me.InformesToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ControlDeMovimientosToolStripMenuItem, Me.ControlDeCuentaContableToolStripMenuItem, Me.ToolStripSeparator2, Me.PropuestasDeAsientosToolStripMenuItem})
        Me.InformesToolStripMenuItem.Name = "InformesToolStripMenuItem"
        Me.InformesToolStripMenuItem.Size = New System.Drawing.Size(66, 48)
        Me.InformesToolStripMenuItem.Text = "&Informes"
        '
        'ControlDeMovimientosToolStripMenuItem
        '
        Me.ControlDeMovimientosToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ComprasToolStripMenuItem2, Me.VentasToolStripMenuItem2, Me.ToolStripSeparator3, Me.CostosDeVentasToolStripMenuItem, Me.CobrosAClientesToolStripMenuItem1, Me.DevolucionesDeVentasToolStripMenuItem1, Me.ToolStripSeparator10, Me.BancosToolStripMenuItem1, Me.PagosAProveedoresToolStripMenuItem1, Me.DevolucionesDeComprasToolStripMenuItem1, Me.ToolStripSeparator11, Me.OrdenDeProducciónToolStripMenuItem, Me.AjustesToolStripMenuItem1, Me.TransferenciasToolStripMenuItem1, Me.ProducciónMataderoToolStripMenuItem})
        Me.ControlDeMovimientosToolStripMenuItem.Name = "ControlDeMovimientosToolStripMenuItem"
        Me.ControlDeMovimientosToolStripMenuItem.Size = New System.Drawing.Size(222, 22)
        Me.ControlDeMovimientosToolStripMenuItem.Text = "Control de Movimientos"
        '
        'ComprasToolStripMenuItem2
        '
        Me.ComprasToolStripMenuItem2.Name = "ComprasToolStripMenuItem2"
        Me.ComprasToolStripMenuItem2.Size = New System.Drawing.Size(212, 22)
        Me.ComprasToolStripMenuItem2.Text = "Compras"
        '
        'VentasToolStripMenuItem2
        '
        Me.VentasToolStripMenuItem2.Name = "VentasToolStripMenuItem2"
        Me.VentasToolStripMenuItem2.Size = New System.Drawing.Size(212, 22)
        Me.VentasToolStripMenuItem2.Text = "Ventas"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(209, 6)
        '
        'CostosDeVentasToolStripMenuItem
        '
        Me.CostosDeVentasToolStripMenuItem.Name = "CostosDeVentasToolStripMenuItem"
        Me.CostosDeVentasToolStripMenuItem.Size = New System.Drawing.Size(212, 22)
        Me.CostosDeVentasToolStripMenuItem.Text = "Costos de Ventas"
        '
        'CobrosAClientesToolStripMenuItem1
        '
        Me.CobrosAClientesToolStripMenuItem1.Name = "CobrosAClientesToolStripMenuItem1"
        Me.CobrosAClientesToolStripMenuItem1.Size = New System.Drawing.Size(212, 22)
        Me.CobrosAClientesToolStripMenuItem1.Text = "Cobros a Clientes"
        '
        'DevolucionesDeVentasToolStripMenuItem1
        '
        Me.DevolucionesDeVentasToolStripMenuItem1.Name = "DevolucionesDeVentasToolStripMenuItem1"
        Me.DevolucionesDeVentasToolStripMenuItem1.Size = New System.Drawing.Size(212, 22)
        Me.DevolucionesDeVentasToolStripMenuItem1.Text = "Devoluciones de Ventas"
        '
        'ToolStripSeparator10
        '
        Me.ToolStripSeparator10.Name = "ToolStripSeparator10"
        Me.ToolStripSeparator10.Size = New System.Drawing.Size(209, 6)
        '
        'BancosToolStripMenuItem1
        '
        Me.BancosToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DepósitosToolStripMenuItem1, Me.ChequesToolStripMenuItem1})
        Me.BancosToolStripMenuItem1.Name = "BancosToolStripMenuItem1"
        Me.BancosToolStripMenuItem1.Size = New System.Drawing.Size(212, 22)
        Me.BancosToolStripMenuItem1.Text = "Bancos"
        '
        'DepósitosToolStripMenuItem1
        '
        Me.DepósitosToolStripMenuItem1.Name = "DepósitosToolStripMenuItem1"
        Me.DepósitosToolStripMenuItem1.Size = New System.Drawing.Size(126, 22)
        Me.DepósitosToolStripMenuItem1.Text = "Depósitos"
        '
        'ChequesToolStripMenuItem1
        '
        Me.ChequesToolStripMenuItem1.Name = "ChequesToolStripMenuItem1"
        Me.ChequesToolStripMenuItem1.Size = New System.Drawing.Size(126, 22)
        Me.ChequesToolStripMenuItem1.Text = "Cheques"
        '
        'PagosAProveedoresToolStripMenuItem1
        '
        Me.PagosAProveedoresToolStripMenuItem1.Name = "PagosAProveedoresToolStripMenuItem1"
        Me.PagosAProveedoresToolStripMenuItem1.Size = New System.Drawing.Size(212, 22)
        Me.PagosAProveedoresToolStripMenuItem1.Text = "Pagos a Proveedores"
        '
        'DevolucionesDeComprasToolStripMenuItem1
        '
        Me.DevolucionesDeComprasToolStripMenuItem1.Name = "DevolucionesDeComprasToolStripMenuItem1"
        Me.DevolucionesDeComprasToolStripMenuItem1.Size = New System.Drawing.Size(212, 22)
        Me.DevolucionesDeComprasToolStripMenuItem1.Text = "Devoluciones de Compras"
        '
        'ToolStripSeparator11
        '
        Me.ToolStripSeparator11.Name = "ToolStripSeparator11"
        Me.ToolStripSeparator11.Size = New System.Drawing.Size(209, 6)
        '
        'OrdenDeProducciónToolStripMenuItem
        '
        Me.OrdenDeProducciónToolStripMenuItem.Name = "OrdenDeProducciónToolStripMenuItem"
        Me.OrdenDeProducciónToolStripMenuItem.Size = New System.Drawing.Size(212, 22)
        Me.OrdenDeProducciónToolStripMenuItem.Text = "Orden de Producción"
        '
        'AjustesToolStripMenuItem1
        '
        Me.AjustesToolStripMenuItem1.Name = "AjustesToolStripMenuItem1"
        Me.AjustesToolStripMenuItem1.Size = New System.Drawing.Size(212, 22)
        Me.AjustesToolStripMenuItem1.Text = "Ajustes"
        '
        'TransferenciasToolStripMenuItem1
        '
        Me.TransferenciasToolStripMenuItem1.Name = "TransferenciasToolStripMenuItem1"
        Me.TransferenciasToolStripMenuItem1.Size = New System.Drawing.Size(212, 22)
        Me.TransferenciasToolStripMenuItem1.Text = "Transferencias"
        '
        'ProducciónMataderoToolStripMenuItem
        '
        Me.ProducciónMataderoToolStripMenuItem.Name = "ProducciónMataderoToolStripMenuItem"
        Me.ProducciónMataderoToolStripMenuItem.Size = New System.Drawing.Size(212, 22)
        Me.ProducciónMataderoToolStripMenuItem.Text = "Producción Matadero"
        '
        'ControlDeCuentaContableToolStripMenuItem
        '
        Me.ControlDeCuentaContableToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ClientesToolStripMenuItem1, Me.ProveedoresToolStripMenuItem1, Me.ProductosToolStripMenuItem, Me.ToolStripSeparator12, Me.TipoDeComprobanteToolStripMenuItem, Me.TipoDeGastoToolStripMenuItem, Me.ToolStripSeparator13, Me.TipoDeCréditoToolStripMenuItem, Me.TipoDeDébitoToolStripMenuItem})
        Me.ControlDeCuentaContableToolStripMenuItem.Name = "ControlDeCuentaContableToolStripMenuItem"
        Me.ControlDeCuentaContableToolStripMenuItem.Size = New System.Drawing.Size(222, 22)
        Me.ControlDeCuentaContableToolStripMenuItem.Text = "Control de Cuenta Contable"
        '
        'ClientesToolStripMenuItem1
        '
        Me.ClientesToolStripMenuItem1.Name = "ClientesToolStripMenuItem1"
        Me.ClientesToolStripMenuItem1.Size = New System.Drawing.Size(190, 22)
        Me.ClientesToolStripMenuItem1.Text = "Clientes"
        '
        'ProveedoresToolStripMenuItem1
        '
        Me.ProveedoresToolStripMenuItem1.Name = "ProveedoresToolStripMenuItem1"
        Me.ProveedoresToolStripMenuItem1.Size = New System.Drawing.Size(190, 22)
        Me.ProveedoresToolStripMenuItem1.Text = "Proveedores"
        '
        'ProductosToolStripMenuItem
        '
        Me.ProductosToolStripMenuItem.Name = "ProductosToolStripMenuItem"
        Me.ProductosToolStripMenuItem.Size = New System.Drawing.Size(190, 22)
        Me.ProductosToolStripMenuItem.Text = "Productos"
        '
        'ToolStripSeparator12
        '
        Me.ToolStripSeparator12.Name = "ToolStripSeparator12"
        Me.ToolStripSeparator12.Size = New System.Drawing.Size(187, 6)
        '
        'TipoDeComprobanteToolStripMenuItem
        '
        Me.TipoDeComprobanteToolStripMenuItem.Name = "TipoDeComprobanteToolStripMenuItem"
        Me.TipoDeComprobanteToolStripMenuItem.Size = New System.Drawing.Size(190, 22)
        Me.TipoDeComprobanteToolStripMenuItem.Text = "Tipo de Comprobante"
        '
        'TipoDeGastoToolStripMenuItem
        '
        Me.TipoDeGastoToolStripMenuItem.Name = "TipoDeGastoToolStripMenuItem"
        Me.TipoDeGastoToolStripMenuItem.Size = New System.Drawing.Size(190, 22)
        Me.TipoDeGastoToolStripMenuItem.Text = "Tipo de Gasto"
        '
        'ToolStripSeparator13
        '
        Me.ToolStripSeparator13.Name = "ToolStripSeparator13"
        Me.ToolStripSeparator13.Size = New System.Drawing.Size(187, 6)
        '
        'TipoDeCréditoToolStripMenuItem
        '
        Me.TipoDeCréditoToolStripMenuItem.Name = "TipoDeCréditoToolStripMenuItem"
        Me.TipoDeCréditoToolStripMenuItem.Size = New System.Drawing.Size(190, 22)
        Me.TipoDeCréditoToolStripMenuItem.Text = "Tipo de Crédito"
        '
        'TipoDeDébitoToolStripMenuItem
        '
        Me.TipoDeDébitoToolStripMenuItem.Name = "TipoDeDébitoToolStripMenuItem"
        Me.TipoDeDébitoToolStripMenuItem.Size = New System.Drawing.Size(190, 22)
        Me.TipoDeDébitoToolStripMenuItem.Text = "Tipo de Débito"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(219, 6)
        '
        'PropuestasDeAsientosToolStripMenuItem
        '
        Me.PropuestasDeAsientosToolStripMenuItem.Name = "PropuestasDeAsientosToolStripMenuItem"
        Me.PropuestasDeAsientosToolStripMenuItem.Size = New System.Drawing.Size(222, 22)
        Me.PropuestasDeAsientosToolStripMenuItem.Text = "Propuestas de Asientos"
        '
        'VentanaToolStripMenuItem
        '
        Me.VentanaToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CerrarTodasToolStripMenuItem, Me.OrganizarToolStripMenuItem})
        Me.VentanaToolStripMenuItem.Name = "VentanaToolStripMenuItem"
        Me.VentanaToolStripMenuItem.Size = New System.Drawing.Size(61, 48)
        Me.VentanaToolStripMenuItem.Text = "&Ventana"
        '
        'CerrarTodasToolStripMenuItem
        '
        Me.CerrarTodasToolStripMenuItem.Name = "CerrarTodasToolStripMenuItem"
        Me.CerrarTodasToolStripMenuItem.Size = New System.Drawing.Size(139, 22)
        Me.CerrarTodasToolStripMenuItem.Text = "Cerrar Todas"
        '
        'OrganizarToolStripMenuItem
        '
        Me.OrganizarToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CascadaToolStripMenuItem, Me.MosaicoToolStripMenuItem})
        Me.OrganizarToolStripMenuItem.Name = "OrganizarToolStripMenuItem"
        Me.OrganizarToolStripMenuItem.Size = New System.Drawing.Size(139, 22)
        Me.OrganizarToolStripMenuItem.Text = "Organizar"
        '
        'CascadaToolStripMenuItem
        '
        Me.CascadaToolStripMenuItem.Name = "CascadaToolStripMenuItem"
        Me.CascadaToolStripMenuItem.Size = New System.Drawing.Size(119, 22)
        Me.CascadaToolStripMenuItem.Text = "Cascada"
        '
        'MosaicoToolStripMenuItem
        '
        Me.MosaicoToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.HorizontalToolStripMenuItem, Me.VerticalToolStripMenuItem})
        Me.MosaicoToolStripMenuItem.Name = "MosaicoToolStripMenuItem"
        Me.MosaicoToolStripMenuItem.Size = New System.Drawing.Size(119, 22)
        Me.MosaicoToolStripMenuItem.Text = "Mosaico"
        '
        'HorizontalToolStripMenuItem
        '
        Me.HorizontalToolStripMenuItem.Name = "HorizontalToolStripMenuItem"
        Me.HorizontalToolStripMenuItem.Size = New System.Drawing.Size(129, 22)
        Me.HorizontalToolStripMenuItem.Text = "Horizontal"
        '
        'VerticalToolStripMenuItem
        '
        Me.VerticalToolStripMenuItem.Name = "VerticalToolStripMenuItem"
        Me.VerticalToolStripMenuItem.Size = New System.Drawing.Size(129, 22)
        Me.VerticalToolStripMenuItem.Text = "Vertical"
        '
        'AyudaToolStripMenuItem
        '
        Me.AyudaToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AcercaDeToolStripMenuItem})
        Me.AyudaToolStripMenuItem.Name = "AyudaToolStripMenuItem"
        Me.AyudaToolStripMenuItem.Size = New System.Drawing.Size(53, 48)
        Me.AyudaToolStripMenuItem.Text = "Ayuda"
        '
        'AcercaDeToolStripMenuItem
        '
        Me.AcercaDeToolStripMenuItem.Name = "AcercaDeToolStripMenuItem"
        Me.AcercaDeToolStripMenuItem.Size = New System.Drawing.Size(135, 22)
        Me.AcercaDeToolStripMenuItem.Text = "Acerca de..."
        '
        'VsNetMenuProvider1
        '
        '
        'Timer2
        '
        '
        'MDIIntegracion
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(1370, 547)
        Me.Controls.Add(Me.tlpMenu)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.WinPopup1)
        Me.DoubleBuffered = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.IsMdiContainer = True
        Me.MinimumSize = New System.Drawing.Size(800, 0)
        Me.Name = "MDIIntegracion"
        Me.Padding = New System.Windows.Forms.Padding(0, 50, 0, 0)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.Panel2.ResumeLayout(False)
        Me.tlpMenu.ResumeLayout(False)
        Me.tlpMenu.PerformLayout()
        Me.msMenuPrincipal.ResumeLayout(False)
        Me.msMenuPrincipal.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
