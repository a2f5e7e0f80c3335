' Main MDI window of the accounting integration program, which hosts every other screen as a child
' window. On load it fills the header labels from shared session values (company, branch, user and
' level), shows the executable's file version, starts two timers and reads a background image from
' an XML file beside the executable. Almost every menu handler follows one pattern: set the shared
' ModuloCodigo, ask sentFuncion.Entrar_OpciondeMenu whether the user may enter, open the form
' through AbreForm, and for some forms call a second permission routine that receives that form's
' buttons. AbreForm keeps one child per form Name, and Timer1 keeps Panel2 visible only while no
' child is open.
Namespace Integracion_Contable
Partial Public Class MDIIntegracion
    Inherits System.Windows.Forms.Form

    Private Sub MDIIntegracion_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Puts WinPopup1 at the top of the z-order so the labels and panels laid out with it do
        ' not cover it.
        WinPopup1.BringToFront()

        ' The executable's path is read once here and used below only to get its file version.
        Dim rutaEjecutable As String = Reflection.Assembly.GetExecutingAssembly().Location
        Text = "Integración Contable - " + EmpDescripcion

        ' The branch text here comes from a lookup that gets table and field names plus the
        ' current branch and company codes. The info bar below uses SucDescripcion directly.
        Label1.Text = "SUCURSAL = " + funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", SucCodigo, EmpCodigo)
        ' The trailing " - " is there so the level name chosen below can be appended to it.
        Label2.Text = "USUARIO  = " + UsuDescripcion + " - "

        lblEmpresa.Text = EmpDescripcion.Trim
        lblDatosSucursal.Text = SucDescripcion.Trim + "   PC." + IpMaquina
        lblUsuario.Text = UsuDescripcion.Trim + "   "

        lblVersion.Text = "Versión: " & FileVersionInfo.GetVersionInfo(rutaEjecutable).FileVersion

        ' Maps the numeric level to a label: 1 gives "USUARIO  = name - ADMINISTRADOR". Any other
        ' value leaves the text ending in " - ".
        Select Case UsuNivel
            Case 1
                Label2.Text = Label2.Text & "ADMINISTRADOR"
            Case 2
                Label2.Text = Label2.Text & "SUPERVISOR"
            Case 3
                Label2.Text = Label2.Text & "OPERADOR"
        End Select

        ' Timer1 keeps polling for as long as the window lives. Timer2 fires once for the layout
        ' pass.
        Timer1.Enabled = True
        Timer2.Enabled = True

        ' Runs after the labels and timers are set up, so those are already in place if reading
        ' the XML file throws out of Load.
        Configuraciones()

    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Polls the child list rather than reacting to child events: Panel2 shows only while no
        ' child window is open and hides once one is.
        If Me.MdiChildren.Length = 0 Then
            Panel2.Visible = True
        Else
            Panel2.Visible = False
        End If
    End Sub

    Private Sub Timer2_Tick(sender As Object, e As EventArgs) Handles Timer2.Tick
        'redimencionar el formulario para expandir los botones del tabletable layout
        Me.WindowState = FormWindowState.Minimized
        Me.WindowState = FormWindowState.Maximized
        ' Stopping here makes Timer2 a one-shot. Without it the window would keep minimizing and
        ' maximizing on every tick.
        Me.Timer2.Stop()
    End Sub

    ''' <summary>
    ''' Reads the per-installation settings. At present it acts only on an "Imagen" entry, which it
    ''' uses as the form's background image.
    ''' </summary>
    Sub Configuraciones()

        Dim ensamblado As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()

        Dim s = ensamblado.Location
        Dim s1 = s

        ' Reduces the assembly location to its folder, for example C:\App\x.exe becomes C:\App.
        s1 = IO.Path.GetDirectoryName(s)
        ' locate config in the same directory as the executable

        Dim f As New IO.FileInfo(s1 & "\ElriVo.xml")

        Dim doc As New Xml.XmlDocument()
        doc.Load(f.FullName)

        ' Load depends on ElriVo.xml sitting beside the executable with a configuration/Usuario
        ' section. A missing file or section throws out of Load, unlike the image step below.
        For Each xNode As Xml.XmlNode In doc.Item("configuration").Item("Usuario")

            ' Only "add" elements are read. Other child nodes of the Usuario section, such as XML
            ' comments, are skipped.
            If xNode.Name = "add" Then

                Dim o1 As String = xNode.Attributes.GetNamedItem("key").Value

                ' Keys other than "Imagen" are read but ignored.
                If o1 = "Imagen" Then
                    Try
                        ' An empty value keeps whatever background image the form already had.
                        If xNode.Attributes.GetNamedItem("value").Value.ToString <> "" Then
                            ' A bad path or an unreadable image is swallowed by the Catch below,
                            ' so the window opens without the image. If several "Imagen" entries
                            ' exist, each one that loads replaces the previous image.
                            Me.BackgroundImage = Image.FromFile(xNode.Attributes.GetNamedItem("value").Value.ToString)
                        End If
                    Catch ex As Exception

                    End Try
                End If

            End If

        Next
    End Sub
    Private Sub MDIIntegracion_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' Repaints first, so the menu layout below is adjusted on a freshly drawn window.
        Me.Refresh()

        ' Below 1000 pixels wide, column 4 of the menu table is collapsed to zero width. For
        ' example, at 900 pixels it is hidden, and at 1200 it returns to AutoSize, which sizes the
        ' column to its content.
        If Me.Width < 1000 Then
            tlpMenu.ColumnStyles(4).SizeType = SizeType.Absolute
            tlpMenu.ColumnStyles(4).Width = 0
        Else
            tlpMenu.ColumnStyles(4).SizeType = SizeType.AutoSize
        End If

    End Sub

    ''' <summary>
    ''' Opens formulario as an MDI child, keeping at most one open child per form Name. The caller
    ''' creates the instance and gives it up: it is either shown or disposed here.
    ''' </summary>
    Public Sub AbreForm(ByVal formulario As Form)
        Dim ii As Integer
        Dim frm As Form

        ' Scans the children open right now. With none open, the loop body never runs and the form
        ' is always shown.
        For ii = 0 To Me.MdiChildren.Length - 1
            frm = MdiChildren(ii)
            ' A child with the same Name already exists, so the new instance is thrown away and
            ' the existing window gets focus instead of a duplicate being opened.
            If frm.Name Is formulario.Name Then
                formulario.Dispose()
                frm.Focus()
                Return
            End If
        Next

        ' Setting MdiParent before Show makes the form open inside this window instead of as a
        ' separate top-level window.
        formulario.MdiParent = Me
        formulario.Show()
        Me.Refresh()
    End Sub
    Private Sub AcercaDeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AcercaDeToolStripMenuItem.Click
        ' Shown modally, so the main window waits until the About box is closed.
        Dim form As AcercaDe = New AcercaDe()
        form.ShowDialog()
    End Sub
    Private Sub CambiarDeEmpresaToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CambiarDeEmpresaToolStripMenuItem.Click
        ' main() runs inside this click handler after this window is already closed. It is disposed
        ' only when main returns: a window disposed while still in ShowDialog ends the next dialog
        ' at once under Mono.
        Me.Close()
        main()
        Me.Dispose()
    End Sub
    Private Sub SalirToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SalirToolStripMenuItem1.Click
        ' Forces a collection and disposes the window. Then End stops the whole process at once,
        ' without returning to any caller.
        GC.Collect()
        Me.Dispose(True)
        End
    End Sub

    Private Sub CascadaToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CascadaToolStripMenuItem.Click
        ' The three layout items rearrange the open children: cascaded, tiled one above another,
        ' or tiled side by side.
        LayoutMdi(MdiLayout.Cascade)
    End Sub
    Private Sub HorizontalToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HorizontalToolStripMenuItem.Click
        LayoutMdi(MdiLayout.TileHorizontal)
    End Sub
    Private Sub VerticalToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles VerticalToolStripMenuItem.Click
        LayoutMdi(MdiLayout.TileVertical)
    End Sub
    Private Sub CerrarTodasToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CerrarTodasToolStripMenuItem.Click
        Dim i As Integer
        ' The loop count is fixed at the start and index 0 is closed each time, because each read
        ' of MdiChildren returns the current list and a closed child drops out of it. If a child
        ' cancels its close, it stays at index 0 and is asked again, so the children after it
        ' remain open.
        For i = 0 To MdiChildren.Length - 1
            MdiChildren(0).Close()
        Next
        Me.Refresh()
    End Sub
    Private Sub MenuMemoria_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Minimizes now and lets TimerOptimizer restore the window on its next tick.
        Me.WindowState = FormWindowState.Minimized
        TimerOptimizer.Enabled = True
    End Sub
    Private Sub TimerOptimizer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerOptimizer.Tick
        Me.WindowState = FormWindowState.Maximized
        ' Disabling the timer here makes the restore happen only once for each minimize.
        TimerOptimizer.Enabled = False
    End Sub
    Private Sub MenuUsuarios_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' The form is created before the access check, so a denied user still causes one instance
        ' to be built.
        Dim form As Usuario = New Usuario()
        ModuloCodigo = "Usuario"
        ' Level 1 (ADMINISTRADOR) skips both permission checks and gets the form directly. Every
        ' other level goes through the menu check and then the button check.
        If UsuNivel <> 1 Then
            If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
                MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
                Exit Sub
            End If

            AbreForm(form)

            ' Runs after AbreForm, so the form is already visible. Its navigation and edit buttons
            ' are passed in. A False result only shows a message, and the form stays open.
            If sentFuncion.Otorgarpermisos_sin_reporte(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", form.cmdAnterior, form.cmdPrimero, form.cmdSiguiente _
                                                       , form.cmdUltimo, form.cmdEliminar, form.cmdBuscarCodigo, form.cmdNuevo, form.cmdModificar, EmpCodigo) = False Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
                Exit Sub
            End If
        Else
            AbreForm(form)
        End If
    End Sub
    Private Sub MódulosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MódulosToolStripMenuItem.Click
        VerificarModulos()
    End Sub
    Private Sub PropuestasDeAsientosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PropuestasDeAsientosToolStripMenuItem.Click
        ' Same flow as the other report screens: a menu check before opening, then a button check
        ' that receives only cmdMostrar.
        Dim form As PropuestaAsiento = New PropuestaAsiento()
        ' ModuloCodigo is shared state. It must hold this module's name before Entrar_OpciondeMenu
        ' is called, because later menu clicks overwrite it.
        ModuloCodigo = "Propuestas de Asientos"
        ' A result of 0 means the user may not enter. Any other value lets the form open.
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
            Exit Sub
        End If

        AbreForm(form)

        If sentFuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO",
                                                form.cmdMostrar, EmpCodigo) = False Then
            MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            Exit Sub
        End If
    End Sub
    Private Sub MenuMonedas_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' This screen's second check receives the full set of navigation and edit buttons,
        ' including cmdBuscar, instead of only cmdMostrar.
        Dim form As Moneda = New Moneda()
        ModuloCodigo = "Monedas y Cotización"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
            Exit Sub
        End If

        AbreForm(form)

        If sentFuncion.Otorgarpermisos_sin_reporte(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", form.cmdAnterior, form.cmdPrimero, form.cmdSiguiente _
                                               , form.cmdUltimo, form.cmdEliminar, form.cmdBuscar, form.cmdNuevo, form.cmdModificar, EmpCodigo) = False Then
            MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            Exit Sub
        End If
    End Sub
    Private Sub MadreToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MadreToolStripMenuItem.Click
        ' Only the entry check applies here. No button-level check follows AbreForm.
        Dim form As Madre = New Madre()
        ModuloCodigo = "Madre"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
            Exit Sub
        End If

        AbreForm(form)

    End Sub
    Private Sub VentasToolStripMenuItem2_Click(sender As Object, e As EventArgs) Handles VentasToolStripMenuItem2.Click
        ' The sales book control screen goes through both checks. Only cmdMostrar is passed to the
        ' second one.
        Dim form As VentasContabilidad = New VentasContabilidad()
        ModuloCodigo = "Control de Ventas en el Libro"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
            Exit Sub
        End If

        AbreForm(form)

        If sentFuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO",
                                                form.cmdMostrar, EmpCodigo) = False Then
            MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            Exit Sub
        End If
    End Sub
    Private Sub ComprasToolStripMenuItem2_Click(sender As Object, e As EventArgs) Handles ComprasToolStripMenuItem2.Click
        ' Mirrors the sales book handler above for the purchase book.
        Dim form As ComprasContabilidad = New ComprasContabilidad()
        ModuloCodigo = "Control de Compras en el Libro"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
            Exit Sub
        End If

        AbreForm(form)

        If sentFuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO",
                                                form.cmdMostrar, EmpCodigo) = False Then
            MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            Exit Sub
        End If
    End Sub
    Private Sub DevolucionesDeVentasToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DevolucionesDeVentasToolStripMenuItem.Click
        ' Opens the sales returns screen after the entry check only.
        Dim form As frmIntegracionContableDevolucion = New frmIntegracionContableDevolucion()
        ModuloCodigo = "Devoluciones de Ventas"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
            Exit Sub
        End If

        AbreForm(form)

    End Sub


    Private Sub EliminarPropuestasDeAsientosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EliminarPropuestasDeAsientosToolStripMenuItem.Click
        ' On this form the button passed to the second check is cmdEliminar, not cmdMostrar.
        Dim form As EliminarPropuestaAsiento = New EliminarPropuestaAsiento
        ModuloCodigo = "Eliminar Propuestas de Asientos"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
            Exit Sub
        End If

        AbreForm(form)

        If sentFuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO",
                                                form.cmdEliminar, EmpCodigo) = False Then
            MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            Exit Sub
        End If
    End Sub


    Private Sub GeneraciónDeAsientosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GeneraciónDeAsientosToolStripMenuItem.Click
        ' Entry check only, then the form opens. No button-level permissions are applied
        ' afterwards.
        Dim form As frmTraspasoContabilidad = New frmTraspasoContabilidad

        ModuloCodigo = "Generación de Asientos"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
            Exit Sub
        End If

        AbreForm(form)


    End Sub


    Private Sub PagosAProveedoresToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PagosAProveedoresToolStripMenuItem.Click
        ' Supplier payments screen: the entry check decides alone, with no second check.
        Dim form As frmIntegracionContableProveedores = New frmIntegracionContableProveedores


        ModuloCodigo = "Pagos a Proveedores"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
            Exit Sub
        End If

        AbreForm(form)

    End Sub
    Private Sub ClientesToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ClientesToolStripMenuItem1.Click
        ' From here down to the expense types handler, each form gets the same two-step check with
        ' cmdMostrar, each under its own module name.
        Dim form As RangoClientesConCta = New RangoClientesConCta()
        ModuloCodigo = "Cuentas Contables de Clientes"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
            Exit Sub
        End If

        AbreForm(form)

        If sentFuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO",
                                                form.cmdMostrar, EmpCodigo) = False Then
            MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            Exit Sub
        End If
    End Sub
    Private Sub ProductosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ProductosToolStripMenuItem.Click
        ' The module name here must match the name that Entrar_OpciondeMenu and
        ' Otorgarpermisos_reportes are queried with, or access is denied.
        Dim form As RangoProductosCuentaContable = New RangoProductosCuentaContable()
        ModuloCodigo = "Cuentas Contables de Productos"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
            Exit Sub
        End If

        AbreForm(form)

        If sentFuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO",
                                                form.cmdMostrar, EmpCodigo) = False Then
            MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            Exit Sub
        End If
    End Sub
    Private Sub ProveedoresToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ProveedoresToolStripMenuItem1.Click
        ' Supplier accounts screen: opens after the entry check, then its cmdMostrar is put
        ' through the report permission check.
        Dim form As RangoProveedoresConCta = New RangoProveedoresConCta()
        ModuloCodigo = "Cuentas Contables de Proveedores"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
            Exit Sub
        End If

        AbreForm(form)

        If sentFuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO",
                                                form.cmdMostrar, EmpCodigo) = False Then
            MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            Exit Sub
        End If
    End Sub
    Private Sub TipoDeComprobanteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TipoDeComprobanteToolStripMenuItem.Click
        ' Voucher type accounts screen, with the same two checks as the neighbouring handlers.
        Dim form As RangoComproConCta = New RangoComproConCta()
        ModuloCodigo = "Cuentas Contables de Comprobantes"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
            Exit Sub
        End If

        AbreForm(form)

        If sentFuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO",
                                                form.cmdMostrar, EmpCodigo) = False Then
            MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            Exit Sub
        End If
    End Sub
    Private Sub TipoDeGastoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TipoDeGastoToolStripMenuItem.Click
        ' Expense type accounts: same flow, with cmdMostrar as the only button checked.
        Dim form As RangoGastoConCta = New RangoGastoConCta()
        ModuloCodigo = "Cuentas Contables de Tipos de Gastos"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
            Exit Sub
        End If

        AbreForm(form)

        If sentFuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO",
                                                form.cmdMostrar, EmpCodigo) = False Then
            MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            Exit Sub
        End If
    End Sub
    Private Sub ComprasToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ComprasToolStripMenuItem1.Click
        ' Purchase book reversal opens after the entry check alone.
        Dim form As frmReversionContableCompras = New frmReversionContableCompras()
        ModuloCodigo = "Reversión del Libro de Compras"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
            Exit Sub
        End If

        AbreForm(form)


    End Sub

    Private Sub TransferenciasToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' Opens the bank entries reversal screen under the module name "Reversion de Asientos de
        ' Bancos", with the entry check only.
        Dim form As ReversionAsientosBancos = New ReversionAsientosBancos()
        ModuloCodigo = "Reversion de Asientos de Bancos"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
            Exit Sub
        End If

        AbreForm(form)

    End Sub

    Private Sub SistemaToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' Opens the payments reversal screen after the entry check.
        Dim form As ReversionAsientosPagos = New ReversionAsientosPagos()
        ModuloCodigo = "Reversion de Asientos de Pagos"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
            Exit Sub
        End If

        AbreForm(form)

    End Sub

    Private Sub VentasToolStripMenuItem1_Click(sender As Object, e As EventArgs)
        ' Opens the cost entries reversal screen after the entry check.
        Dim form As ReversionAsientosCostoVentas = New ReversionAsientosCostoVentas()
        ModuloCodigo = "Reversion de Asientos de Costos"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
            Exit Sub
        End If

        AbreForm(form)

    End Sub

    Private Sub CobrosAClientesToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles CobrosAClientesToolStripMenuItem.Click
        ' Customer collections screen, gated by the entry check only.
        Dim form As frmIntegracionCobranzas = New frmIntegracionCobranzas


        ModuloCodigo = "Cobros a Clientes"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
            Exit Sub
        End If

        AbreForm(form)

    End Sub

    Private Sub VentasToolStripMenuItem1_Click_1(sender As Object, e As EventArgs) Handles VentasToolStripMenuItem1.Click
        ' Sales book reversal uses the accented module name "Reversión del Libro de Ventas". The
        ' lookup receives exactly this string.
        Dim form As ReversionIntegracionContableVentas = New ReversionIntegracionContableVentas()
        ModuloCodigo = "Reversión del Libro de Ventas"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
            Exit Sub
        End If

        AbreForm(form)
    End Sub

    Private Sub VerificarActualizacionesToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' Opens the same cost reversal form under the same module name as
        ' VentasToolStripMenuItem1_Click. Because AbreForm matches by Name, both handlers lead to
        ' a single open window.
        Dim form As ReversionAsientosCostoVentas = New ReversionAsientosCostoVentas()
        ModuloCodigo = "Reversion de Asientos de Costos"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
            Exit Sub
        End If

        AbreForm(form)


    End Sub

    Private Sub CostosDeVentasToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' Opens the collections reversal screen after the entry check, under "Reversion de
        ' Asientos de Cobranzas".
        Dim form As ReversionAsientosCobranzas = New ReversionAsientosCobranzas()
        ModuloCodigo = "Reversion de Asientos de Cobranzas"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
            Exit Sub
        End If

        AbreForm(form)


    End Sub


End Class
End Namespace
