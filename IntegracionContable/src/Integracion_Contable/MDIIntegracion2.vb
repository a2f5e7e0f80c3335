Namespace Integracion_Contable
''' <summary>
''' MDI main window of the accounting integration module. Almost every menu handler follows the same
''' three steps. It builds the target form, stores a module name in the shared ModuloCodigo, and
''' asks sentfuncion.Entrar_OpciondeMenu whether the current user (UsuCodigo), company (EmpCodigo)
''' and system (NumSistemas) may use that module. Only then is the form opened as an MDI child
''' through AbreForm. The module name string is the key the access check uses, so renaming it
''' changes which stored permission applies.
''' </summary>
Public Class MDIIntegracion2

    ''' <summary>
    ''' Opens a form as an MDI child of this window, keeping at most one child per form Name. It
    ''' walks the current MdiChildren array. When an open child's Name matches the new form's Name
    ''' under the Is operator, the new instance is discarded and the existing window gets focus.
    ''' Otherwise the new form is attached and shown.
    ''' </summary>
    Public Sub AbreForm(ByVal formulario As System.Windows.Forms.Form)
        Dim i As Integer
        Dim formAux As Form
        ' MdiChildren returns an array of the children open at this moment. Forms opened or closed
        ' later do not change this loop; with no children open, Length - 1 is -1 and the body
        ' never runs.
        For i = 0 To Me.MdiChildren.Length - 1
            formAux = Me.MdiChildren(i)
            If formAux.Name Is formulario.Name Then
                ' The duplicate instance was never shown, so it is disposed here instead of being
                ' left alive. After this call the caller's reference points to a disposed form,
                ' while the user works with the already open window.
                formulario.Dispose()
                ' Exit Sub right after focusing skips the attach-and-show steps below, so a second
                ' click on the same menu item never stacks a second copy.
                formAux.Focus()
                Exit Sub
            End If
        Next
        ' MdiParent must be set before Show; otherwise the form would open as a separate top-level
        ' window instead of inside this parent's client area.
        formulario.MdiParent = Me
        formulario.Show()
        ' Repaints the parent so the newly added child and its menu merge are drawn at once.
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Fills the status links and the title label from shared session values. SucDescripcion,
    ''' IpMaquina and EmpDescripcion must already hold non-Nothing strings when Load runs, because
    ''' Trim is called on each of them directly.
    ''' </summary>
    Private Sub texto()
        Me.MetroLink2.Text = SucDescripcion.Trim()
        Me.MetroLink1.Text = "PC " & IpMaquina.Trim()
        Me.MetroLink4.Text = EmpDescripcion.Trim()
        ' The "version" shown is the executable's last write time converted with CStr, so it
        ' follows the current culture's date format and changes whenever the file is copied or
        ' rewritten, not only when it is rebuilt.
        Me.MetroLabel1.Text = "Elrivo - Integración Contable - " & "Versión: " & CStr(IO.File.GetLastWriteTime(Application.ExecutablePath))
    End Sub

    'Inicia el Reloj
    Private Sub activar_Timer(ByRef timer As Timer, ByVal intervalo As Long)

        ' Only an idle timer is configured; if the timer is already enabled, its existing interval
        ' is kept and the new value is ignored. The Long interval is narrowed to the Integer
        ' Interval property, so a value above Integer.MaxValue fails the conversion.
        If Not timer.Enabled Then
            timer.Interval = intervalo
            timer.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Purchases stock integration. The form is built before the access check, so on denial the
    ''' instance is created but never shown.
    ''' </summary>
    Private Sub StockToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles StockToolStripMenuItem.Click
        Dim nuevoFormulario As frmIntegracionContableCompras


        nuevoFormulario = New frmIntegracionContableCompras

        ' ModuloCodigo is shared state. It keeps the last chosen module name after this handler
        ' returns, and whatever runs next sees it.
        ModuloCodigo = "Integración de Compras - Stock"

        ' A return value of 0 means denied; any other value lets the form open. The call reads the
        ' shared user, company and system codes, so these must be set at login.
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)

        End If

    End Sub

    ''' <summary>
    ''' Supplier-side purchase integration; same guard-then-open sequence, keyed by its own module
    ''' name.
    ''' </summary>
    Private Sub ProveedoresToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ProveedoresToolStripMenuItem1.Click
        Dim nuevoFormulario As frmIntegracionContableComprasProveedores

        nuevoFormulario = New frmIntegracionContableComprasProveedores
        ModuloCodigo = "Integración de Compras - Proveedores"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)

        End If
    End Sub

    ''' <summary>
    ''' Sales stock integration. Note that the menu item name ends in 1 even though it belongs to
    ''' the sales branch; the Handles clause decides which item triggers it.
    ''' </summary>
    Private Sub StockToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles StockToolStripMenuItem1.Click

        Dim nuevoFormulario As frmIntegracionContableVentas

        nuevoFormulario = New frmIntegracionContableVentas

        ModuloCodigo = "Integración de Ventas - Stock"

        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)

        End If
    End Sub

    ''' <summary>
    ''' Sales integration on customer accounts; access is keyed by "Integración de Ventas -
    ''' Clientes".
    ''' </summary>
    Private Sub ClientesToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ClientesToolStripMenuItem1.Click
        Dim nuevoFormulario As frmIntegracionContableVentasEnClientes

        nuevoFormulario = New frmIntegracionContableVentasEnClientes
        ModuloCodigo = "Integración de Ventas - Clientes"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)

        End If
    End Sub

    ''' <summary>
    ''' The key here, "Costos de Ventas", differs from the one used by the control screen further
    ''' down ("Control de Costos de Ventas"), so the two screens are granted separately.
    ''' </summary>
    Private Sub CostosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CostosToolStripMenuItem.Click

        Dim nuevoFormulario As frmIntegracionContableVentasCostos

        nuevoFormulario = New frmIntegracionContableVentasCostos

        ModuloCodigo = "Costos de Ventas"

        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)

        End If


    End Sub

    ''' <summary>
    ''' Customer collections integration, opened only after the access check passes.
    ''' </summary>
    Private Sub CobrosAClientesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CobrosAClientesToolStripMenuItem.Click

        Dim nuevoFormulario As frmIntegracionCobranzas

        nuevoFormulario = New frmIntegracionCobranzas

        ModuloCodigo = "Cobros a Clientes"

        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)

        End If


    End Sub

    ''' <summary>
    ''' Sales returns integration; its key is distinct from the control screen's "Control de
    ''' Devoluciones de Ventas".
    ''' </summary>
    Private Sub DevolucionesDeVentasToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DevolucionesDeVentasToolStripMenuItem.Click
        Dim nuevoFormulario As frmIntegracionContableDevolucion

        nuevoFormulario = New frmIntegracionContableDevolucion

        ModuloCodigo = "Devoluciones de Ventas"

        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)

        End If
    End Sub

    ''' <summary>
    ''' Turning off CheckForIllegalCrossThreadCalls disables, for every control in the process, the
    ''' Windows Forms check that throws when a control is touched from a thread other than the one
    ''' that created it. It is set before texto so it is in place before any child form opens.
    ''' </summary>
    Private Sub MDIIntegracion2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        CheckForIllegalCrossThreadCalls = False

        ' Status labels are filled once at load; later changes to the shared session values are
        ' not reflected until the form reloads.
        texto()
    End Sub

    ''' <summary>
    ''' Bank deposits integration; the control counterpart at DepósitosToolStripMenuItem uses the
    ''' separate key "Control de Depósitos".
    ''' </summary>
    Private Sub DepositosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DepositosToolStripMenuItem.Click
        Dim nuevoFormulario As frmIntegracionContableBancos

        nuevoFormulario = New frmIntegracionContableBancos
        ModuloCodigo = "Depósitos"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)

        End If
    End Sub

    ''' <summary>
    ''' Cheques integration keyed by "Cheques".
    ''' </summary>
    Private Sub ChequesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ChequesToolStripMenuItem.Click
        Dim nuevoFormulario As frmIntegracionContableBancosCheques

        nuevoFormulario = New frmIntegracionContableBancosCheques
        ModuloCodigo = "Cheques"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)

        End If
    End Sub

    ''' <summary>
    ''' Supplier payments integration; access key "Pagos a Proveedores".
    ''' </summary>
    Private Sub PagosAProveedoresToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PagosAProveedoresToolStripMenuItem.Click

        Dim nuevoFormulario As frmIntegracionContableProveedores

        nuevoFormulario = New frmIntegracionContableProveedores

        ModuloCodigo = "Pagos a Proveedores"

        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)

        End If


    End Sub

    ''' <summary>
    ''' Purchase returns integration. The key "Devoluciones de Compras" is also used by the purchase
    ''' returns control handler below, so one permission entry governs both screens.
    ''' </summary>
    Private Sub DevolucionesDeComprasToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DevolucionesDeComprasToolStripMenuItem.Click
        Dim nuevoFormulario As frmIntegracionContableDevolucionCompra

        nuevoFormulario = New frmIntegracionContableDevolucionCompra

        ModuloCodigo = "Devoluciones de Compras"

        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)

        End If
    End Sub

    ''' <summary>
    ''' Besides the menu-level check, this handler makes a second permission call after the form is
    ''' already open.
    ''' </summary>
    Private Sub AcreditaciónDeAnticipoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AcreditaciónDeAnticipoToolStripMenuItem.Click
        Dim nuevoFormulario As frmIntegracionAcreditacionActicipo

        nuevoFormulario = New frmIntegracionAcreditacionActicipo
        ModuloCodigo = "Acreditación de Anticipo"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)
            ' Otorgarpermisos_reportes receives the module key, the table names MODULOS, USUARIO,
            ' SISTEMAS and MODULOUSUARIO, and the form's cmdIntegrar button. A False result only
            ' shows a notice; the form stays open. It runs after AbreForm, so if a copy was
            ' already open, the button passed belongs to the disposed duplicate.
            If sentfuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", nuevoFormulario.cmdIntegrar, EmpCodigo) = False Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If


        End If
    End Sub

    ''' <summary>
    ''' Empty handler: clicking this menu item has no effect.
    ''' </summary>
    Private Sub LiquidaciónDeSalarioToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LiquidaciónDeSalarioToolStripMenuItem.Click

    End Sub

    ''' <summary>
    ''' Same two-stage pattern as the advance crediting screen, with the key "Liquidación de
    ''' Anticipo" and the form's cmdIntegrar button.
    ''' </summary>
    Private Sub LiquidaciónDeAnticipoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LiquidaciónDeAnticipoToolStripMenuItem.Click
        Dim nuevoFormulario As frmIntegracionLiquidacionActicipo

        nuevoFormulario = New frmIntegracionLiquidacionActicipo
        ModuloCodigo = "Liquidación de Anticipo"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)
            If sentfuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", nuevoFormulario.cmdIntegrar, EmpCodigo) = False Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If


        End If
    End Sub

    ''' <summary>
    ''' Salary provision integration; passes cmdIntegrar to the second permission call after
    ''' opening.
    ''' </summary>
    Private Sub ProvisiónDeSueldoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ProvisiónDeSueldoToolStripMenuItem.Click
        Dim nuevoFormulario As frmIntegracionProvisionSueldo

        nuevoFormulario = New frmIntegracionProvisionSueldo
        ModuloCodigo = "Provisión de Sueldo"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)
            If sentfuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", nuevoFormulario.cmdIntegrar, EmpCodigo) = False Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If


        End If
    End Sub

    ''' <summary>
    ''' Monthly payroll integration. Its key, "Liquidación Mensual", differs from the menu caption,
    ''' and the permission lookup is done with this key.
    ''' </summary>
    Private Sub LiquidaciónDeSueldoToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles LiquidaciónDeSueldoToolStripMenuItem1.Click
        Dim nuevoFormulario As frmIntegracionLiquidacionMensual

        nuevoFormulario = New frmIntegracionLiquidacionMensual
        ModuloCodigo = "Liquidación Mensual"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)
            If sentfuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", nuevoFormulario.cmdIntegrar, EmpCodigo) = False Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Product transfers integration; a single access check with no button-level permission call.
    ''' </summary>
    Private Sub TransferenciasToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles TransferenciasToolStripMenuItem1.Click
        Dim nuevoFormulario As TransferenciasProductos

        nuevoFormulario = New TransferenciasProductos
        ModuloCodigo = "Transferencias de Productos"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)

        End If
    End Sub

    ''' <summary>
    ''' Stock adjustments integration; one access check, then AbreForm.
    ''' </summary>
    Private Sub AjustesToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles AjustesToolStripMenuItem1.Click
        Dim nuevoFormulario As Ajustes

        nuevoFormulario = New Ajustes
        ModuloCodigo = "Ajustes"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)

        End If
    End Sub

    ''' <summary>
    ''' Reversal of the purchases book. Only the menu-level check applies; no button is passed for
    ''' further permission.
    ''' </summary>
    Private Sub ComprasToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ComprasToolStripMenuItem1.Click
        Dim nuevoFormulario As frmReversionContableCompras

        nuevoFormulario = New frmReversionContableCompras
        ModuloCodigo = "Reversión del Libro de Compras"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)

        End If
    End Sub

    ''' <summary>
    ''' Reversal of the sales book, guarded by "Reversión del Libro de Ventas".
    ''' </summary>
    Private Sub VentasToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles VentasToolStripMenuItem1.Click
        Dim nuevoFormulario As ReversionIntegracionContableVentas

        nuevoFormulario = New ReversionIntegracionContableVentas
        ModuloCodigo = "Reversión del Libro de Ventas"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)

        End If
    End Sub

    ''' <summary>
    ''' Deleting entry proposals. Here the second permission call receives cmdEliminar instead of
    ''' cmdIntegrar or cmdMostrar, so the button-level right is tied to the delete action.
    ''' </summary>
    Private Sub EliminarPropuestasDeAsientosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EliminarPropuestasDeAsientosToolStripMenuItem.Click
        Dim nuevoFormulario As EliminarPropuestaAsiento

        nuevoFormulario = New EliminarPropuestaAsiento
        ModuloCodigo = "Eliminar Propuestas de Asientos"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)
            If sentfuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", nuevoFormulario.cmdEliminar, EmpCodigo) = False Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If

        End If
    End Sub

    ''' <summary>
    ''' Entry generation screen; menu-level check only.
    ''' </summary>
    Private Sub GeneraciónDeAsientosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GeneraciónDeAsientosToolStripMenuItem.Click
        Dim nuevoFormulario As frmTraspasoContabilidad

        nuevoFormulario = New frmTraspasoContabilidad
        ModuloCodigo = "Generación de Asientos"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)

        End If
    End Sub

    ''' <summary>
    ''' Entry reversal screen, guarded by "Reversión de Asientos".
    ''' </summary>
    Private Sub ReversiónDeAsientosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReversiónDeAsientosToolStripMenuItem.Click
        Dim nuevoFormulario As ReversionAsientos

        nuevoFormulario = New ReversionAsientos
        ModuloCodigo = "Reversión de Asientos"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)

        End If
    End Sub

    ''' <summary>
    ''' From here on, the control screens pass their cmdMostrar button to the second permission
    ''' call, instead of an integration button.
    ''' </summary>
    Private Sub ComprasToolStripMenuItem2_Click(sender As Object, e As EventArgs) Handles ComprasToolStripMenuItem2.Click
        Dim nuevoFormulario As ComprasContabilidad

        nuevoFormulario = New ComprasContabilidad
        ModuloCodigo = "Control de Compras en el Libro"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)
            If sentfuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", nuevoFormulario.cmdMostrar, EmpCodigo) = False Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sales book control; same two-stage check with cmdMostrar.
    ''' </summary>
    Private Sub VentasToolStripMenuItem2_Click(sender As Object, e As EventArgs) Handles VentasToolStripMenuItem2.Click
        Dim nuevoFormulario As VentasContabilidad

        nuevoFormulario = New VentasContabilidad
        ModuloCodigo = "Control de Ventas en el Libro"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)
            If sentfuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", nuevoFormulario.cmdMostrar, EmpCodigo) = False Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Cost of sales control; key "Control de Costos de Ventas", separate from the integration
    ''' screen's "Costos de Ventas".
    ''' </summary>
    Private Sub CostosDeVentasToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CostosDeVentasToolStripMenuItem.Click
        Dim nuevoFormulario As ControlCostoVenta

        nuevoFormulario = New ControlCostoVenta
        ModuloCodigo = "Control de Costos de Ventas"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)
            If sentfuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", nuevoFormulario.cmdMostrar, EmpCodigo) = False Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If

        End If
    End Sub

    ''' <summary>
    ''' Customer collections control with cmdMostrar passed for the button-level permission.
    ''' </summary>
    Private Sub CobrosAClientesToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles CobrosAClientesToolStripMenuItem1.Click
        Dim nuevoFormulario As ControlCobroClientes

        nuevoFormulario = New ControlCobroClientes
        ModuloCodigo = "Control de Cobros a Clientes"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)
            If sentfuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", nuevoFormulario.cmdMostrar, EmpCodigo) = False Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If

        End If
    End Sub

    ''' <summary>
    ''' Sales returns control; key "Control de Devoluciones de Ventas".
    ''' </summary>
    Private Sub DevolucionesDeVentasToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles DevolucionesDeVentasToolStripMenuItem1.Click
        Dim nuevoFormulario As ControlDevolucionVentas

        nuevoFormulario = New ControlDevolucionVentas
        ModuloCodigo = "Control de Devoluciones de Ventas"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)
            If sentfuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", nuevoFormulario.cmdMostrar, EmpCodigo) = False Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Bank deposits control; a different handler from DepositosToolStripMenuItem_Click, which uses
    ''' the unaccented item name and the key "Depósitos".
    ''' </summary>
    Private Sub DepósitosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DepósitosToolStripMenuItem.Click
        Dim nuevoFormulario As ControlBancoDeposito

        nuevoFormulario = New ControlBancoDeposito
        ModuloCodigo = "Control de Depósitos"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)
            If sentfuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", nuevoFormulario.cmdMostrar, EmpCodigo) = False Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Cheques control, with the button-level permission checked on cmdMostrar.
    ''' </summary>
    Private Sub ChequesToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ChequesToolStripMenuItem1.Click
        Dim nuevoFormulario As ControlBancoCheques

        nuevoFormulario = New ControlBancoCheques
        ModuloCodigo = "Control de Cheques"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)
            If sentfuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", nuevoFormulario.cmdMostrar, EmpCodigo) = False Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Supplier payments control, key "Control de Pagos a Proveedores".
    ''' </summary>
    Private Sub PagosAProveedoresToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles PagosAProveedoresToolStripMenuItem1.Click
        Dim nuevoFormulario As ControlPagoProveedores

        nuevoFormulario = New ControlPagoProveedores
        ModuloCodigo = "Control de Pagos a Proveedores"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)
            If sentfuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", nuevoFormulario.cmdMostrar, EmpCodigo) = False Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Purchase returns control. Its key is "Devoluciones de Compras", the same string the
    ''' integration handler uses, unlike the other control screens that use a "Control de ..." key.
    ''' </summary>
    Private Sub DevolucionesDeComprasToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles DevolucionesDeComprasToolStripMenuItem1.Click
        Dim nuevoFormulario As ControlDevolucionCompras

        nuevoFormulario = New ControlDevolucionCompras
        ModuloCodigo = "Devoluciones de Compras"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)
            If sentfuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", nuevoFormulario.cmdMostrar, EmpCodigo) = False Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Production order control, guarded by "Control de Orden de Producción".
    ''' </summary>
    Private Sub OrdenDeProducciónToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OrdenDeProducciónToolStripMenuItem.Click
        Dim nuevoFormulario As ControlOrdenProduccion

        nuevoFormulario = New ControlOrdenProduccion
        ModuloCodigo = "Control de Orden de Producción"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)
            If sentfuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", nuevoFormulario.cmdMostrar, EmpCodigo) = False Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adjustments control; cmdMostrar goes to the second permission call.
    ''' </summary>
    Private Sub AjustesToolStripMenuItem2_Click(sender As Object, e As EventArgs) Handles AjustesToolStripMenuItem2.Click
        Dim nuevoFormulario As ControlAjuste

        nuevoFormulario = New ControlAjuste
        ModuloCodigo = "Control de Ajustes"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)
            If sentfuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", nuevoFormulario.cmdMostrar, EmpCodigo) = False Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Transfers control, key "Control de Transferencias".
    ''' </summary>
    Private Sub TransferenciasToolStripMenuItem2_Click(sender As Object, e As EventArgs) Handles TransferenciasToolStripMenuItem2.Click
        Dim nuevoFormulario As ControlTransferencia

        nuevoFormulario = New ControlTransferencia
        ModuloCodigo = "Control de Transferencias"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)
            If sentfuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", nuevoFormulario.cmdMostrar, EmpCodigo) = False Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Slaughterhouse production control, key "Control de Producción de Matadero".
    ''' </summary>
    Private Sub ProducciónMataderoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ProducciónMataderoToolStripMenuItem.Click
        Dim nuevoFormulario As ControlProduccionMatadero

        nuevoFormulario = New ControlProduccionMatadero
        ModuloCodigo = "Control de Producción de Matadero"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)
            If sentfuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", nuevoFormulario.cmdMostrar, EmpCodigo) = False Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Configuration is the one form opened modally instead of through AbreForm.
    ''' </summary>
    Private Sub SistemaToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles SistemaToolStripMenuItem1.Click
        Dim nuevoFormulario As Configuracion

        nuevoFormulario = New Configuracion

        ModuloCodigo = "Configuración"


        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else

            ' ShowDialog blocks this window until the dialog closes, and the dialog is not an MDI
            ' child, so the duplicate-name check in AbreForm does not apply to it.
            nuevoFormulario.ShowDialog()

        End If
    End Sub

    ''' <summary>
    ''' Despite the menu name, this handler checks for and installs an application update. It first
    ''' checks that the server answers, then requests the update archive, asks the user, and
    ''' downloads it next to the executable. Finally it launches an external extractor and ends the
    ''' process. Users whose UsuNivel is not 1 return silently, with no message.
    ''' </summary>
    Private Sub BackupToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BackupToolStripMenuItem.Click
        ' Revisar usuario 
        If UsuNivel <> 1 Then
            Exit Sub
        End If

        ' The same request variable is reused for both the connectivity probe and the archive
        ' request, and each inner Finally aborts it.
        Dim HttpWReq As Net.HttpWebRequest
        Dim wc As Net.WebClient
        Dim urlArchivo As String = ""
        Dim rutaArchivo As String = ""
        Dim comm As String

        Try

            Me.Refresh()
            Me.Cursor = Cursors.WaitCursor
            ' Disabling the whole window blocks menu clicks during the blocking network calls. The
            ' outer Finally at the end re-enables it on every path, including the Exit Sub returns
            ' inside the inner blocks.
            Me.Enabled = False

            Try
                ' Verificar conexión
                HttpWReq = DirectCast(Net.HttpWebRequest.Create("http://archivos.example/descargas/"), Net.HttpWebRequest)
                HttpWReq.KeepAlive = False
                ' GetResponse throws a WebException for an unreachable host or an error status, so
                ' failures usually reach the Catch below rather than the Else branch.
                HttpWReq.GetResponse()
                If HttpWReq.HaveResponse Then
                    ' Conexión disponible
                Else
                    MsgBox("No se pudo realizar la conección con el Servidor de actualizaciones." + vbNewLine + "Verfique si está conectado a Internet.", MsgBoxStyle.Information, "Update")
                    Exit Sub
                End If

            Catch ex As Net.WebException
                ' The Exit Sub leaves through both the inner and outer Finally blocks, so the
                ' request is aborted and the window is enabled again.
                MsgBox("No se pudo realizar la conección con el Servidor de actualizaciones." + vbNewLine + "Verfique si está conectado a Internet.")
                Exit Sub
            Finally
                ' Abort ends the probe request whether or not it succeeded, before the second
                ' request reuses the variable.
                HttpWReq.Abort()
            End Try

            Try
                ' Buscar actualizaciones
                urlArchivo = "http://archivos.example/descargas/IntegracionContable.rar"
                ' The archive is saved in the folder of the running assembly, under a fixed file
                ' name; an existing file with that name is overwritten by DownloadFile.
                rutaArchivo = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) + "\IntegracionContable.rar"

                HttpWReq = DirectCast(Net.HttpWebRequest.Create(urlArchivo), Net.HttpWebRequest)
                HttpWReq.KeepAlive = True
                ' A missing archive makes GetResponse throw, which the Catch at the end of this
                ' block reports as "no updates available". A successful response is taken to mean
                ' that an update exists.
                HttpWReq.GetResponse()
                If HttpWReq.HaveResponse Then
                    Dim msgRes As MsgBoxResult
                    ' MsgBoxStyle values are combined with + to get a question icon with Yes/No
                    ' buttons; any answer other than Yes skips the download and leaves without a
                    ' message.
                    msgRes = MsgBox("Existen actualizaciones disponibles." + vbNewLine + "¿Desea descargar la actualización?", MsgBoxStyle.Question + MsgBoxStyle.YesNo)

                    If msgRes = MsgBoxResult.Yes Then
                        MsgBox("El sistema pasará al estado de espera hasta completar la descarga." + vbNewLine + "Este proceso puede tardar unos minutos.", MsgBoxStyle.Information, "Update")
                        Me.Refresh()
                        ' Minimizar ventana
                        Me.WindowState = FormWindowState.Minimized

                        ' Iniciar descarga
                        wc = New Net.WebClient()
                        ' DownloadFile is synchronous. The UI thread is blocked until the whole
                        ' file arrives, which is why the window is minimized and disabled first.
                        wc.DownloadFile(urlArchivo, rutaArchivo)

                        ' The window is always restored to Maximized, whatever its state was
                        ' before minimizing.
                        Me.WindowState = FormWindowState.Maximized

                        ' Descarga completada
                        MsgBox("Descarga completada. Reinicie el sistema", MsgBoxStyle.Information)

                        ' Descomprimir archivo
                        Try
                            ' The command runs UnRar from the executable's folder. With the
                            ' switches e -ep -o+ it extracts without stored paths and overwrites
                            ' existing files; -x*.jpg skips every .jpg entry. The archive path is
                            ' wrapped in doubled quotes so spaces in the folder survive.
                            comm = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) + "\UnRar e -ep -o+ """ + rutaArchivo + """ -x*.jpg"

                            ' Shell without a wait flag returns as soon as the extractor starts.
                            ' The End statement right after it stops this process at once, without
                            ' closing forms normally, so the extractor can replace the program's
                            ' files.
                            Shell(comm, AppWinStyle.Hide)

                            End
                        Catch ex As Exception
                            ' Only a failure to start the extractor is reported here; a failed
                            ' extraction inside the external process is not seen.
                            MsgBox("No se pudo descomprimir el archivo", MsgBoxStyle.Information, "Sistema")
                        End Try
                    End If
                Else
                    MsgBox("No existen actualizaciones disponibles")
                End If

            Catch ex As Net.WebException
                ' Any web error while requesting the archive, including a missing file, is
                ' reported as "no updates available".
                MsgBox("No existen actualizaciones disponibles")
            Finally
                HttpWReq.Abort()
            End Try

        Catch ex As Exception
            ' Any other exception in the whole procedure is shown with its own message under the
            ' "Update" caption.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Update")
        Finally
            ' Restoring Enabled and the cursor here guarantees the window is usable again after
            ' every early return or error.
            Me.Enabled = True
            Me.Cursor = Cursors.Default
        End Try

    End Sub

    ''' <summary>
    ''' Opens the Madre form as an MDI child after the usual access check.
    ''' </summary>
    Private Sub MadreToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MadreToolStripMenuItem.Click
        Dim nuevoFormulario As Madre

        nuevoFormulario = New Madre

        ModuloCodigo = "Madre"


        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else

            AbreForm(nuevoFormulario)

        End If
    End Sub

    Private Sub MigraciónToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MigraciónToolStripMenuItem.Click
        ' Delegates entirely to VerificarModulos; this handler does no access check of its own.
        VerificarModulos()
    End Sub

    Private Sub CambiarDeEmpresaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CambiarDeEmpresaToolStripMenuItem.Click
        ' Close runs the normal closing of this window and its MDI children. Application.Restart
        ' then shuts down and starts a new instance, so every shared session value is set again
        ' from startup.
        Close()
        Application.Restart()
    End Sub

    Private Sub SalirToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SalirToolStripMenuItem.Click
        ' Close raises the closing events, but the End statement that follows terminates the
        ' process regardless of whether closing was cancelled.
        Close()
        End
    End Sub

    ''' <summary>
    ''' Supplier account mapping screen; button-level permission checked on cmdMostrar.
    ''' </summary>
    Private Sub ProveedoresToolStripMenuItem2_Click(sender As Object, e As EventArgs) Handles ProveedoresToolStripMenuItem2.Click
        Dim nuevoFormulario As RangoProveedoresConCta

        nuevoFormulario = New RangoProveedoresConCta
        ModuloCodigo = "Cuentas Contables de Proveedores"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)
            If sentfuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", nuevoFormulario.cmdMostrar, EmpCodigo) = False Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Empty handler: this menu item does nothing when clicked.
    ''' </summary>
    Private Sub BancosToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles BancosToolStripMenuItem1.Click

    End Sub

    ''' <summary>
    ''' Customer account mapping, guarded by "Cuentas Contables de Clientes".
    ''' </summary>
    Private Sub ClientesToolStripMenuItem2_Click(sender As Object, e As EventArgs) Handles ClientesToolStripMenuItem2.Click
        Dim nuevoFormulario As RangoClientesConCta

        nuevoFormulario = New RangoClientesConCta
        ModuloCodigo = "Cuentas Contables de Clientes"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)
            If sentfuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", nuevoFormulario.cmdMostrar, EmpCodigo) = False Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Product account mapping, guarded by "Cuentas Contables de Productos".
    ''' </summary>
    Private Sub ProductosToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ProductosToolStripMenuItem1.Click
        Dim nuevoFormulario As RangoProductosCuentaContable

        nuevoFormulario = New RangoProductosCuentaContable
        ModuloCodigo = "Cuentas Contables de Productos"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)
            If sentfuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", nuevoFormulario.cmdMostrar, EmpCodigo) = False Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Voucher type account mapping; same two-stage permission pattern.
    ''' </summary>
    Private Sub TipoDeComprobanteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TipoDeComprobanteToolStripMenuItem.Click
        Dim nuevoFormulario As RangoComproConCta

        nuevoFormulario = New RangoComproConCta
        ModuloCodigo = "Cuentas Contables de Comprobantes"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)
            If sentfuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", nuevoFormulario.cmdMostrar, EmpCodigo) = False Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Expense type account mapping, key "Cuentas Contables de Tipos de Gastos".
    ''' </summary>
    Private Sub TipoDeGastoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TipoDeGastoToolStripMenuItem.Click
        Dim nuevoFormulario As RangoGastoConCta

        nuevoFormulario = New RangoGastoConCta
        ModuloCodigo = "Cuentas Contables de Tipos de Gastos"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)
            If sentfuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", nuevoFormulario.cmdMostrar, EmpCodigo) = False Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Credit type account mapping, key "Cuentas Contables de Tipos de Créditos".
    ''' </summary>
    Private Sub TipoDeCréditoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TipoDeCréditoToolStripMenuItem.Click
        Dim nuevoFormulario As RangoCtaContableTipoCredito

        nuevoFormulario = New RangoCtaContableTipoCredito
        ModuloCodigo = "Cuentas Contables de Tipos de Créditos"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)
            If sentfuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", nuevoFormulario.cmdMostrar, EmpCodigo) = False Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Debit type account mapping, key "Cuentas Contables de Tipos de Débitos".
    ''' </summary>
    Private Sub TipoDeDébitoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TipoDeDébitoToolStripMenuItem.Click
        Dim nuevoFormulario As RangoCtaContableTipoDebito

        nuevoFormulario = New RangoCtaContableTipoDebito
        ModuloCodigo = "Cuentas Contables de Tipos de Débitos"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)
            If sentfuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", nuevoFormulario.cmdMostrar, EmpCodigo) = False Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Entry proposals screen. Unlike the deletion screen, which passes cmdEliminar, it passes
    ''' cmdMostrar for the button-level permission.
    ''' </summary>
    Private Sub PropuestasDeAsientosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PropuestasDeAsientosToolStripMenuItem.Click
        Dim nuevoFormulario As PropuestaAsiento

        nuevoFormulario = New PropuestaAsiento
        ModuloCodigo = "Propuestas de Asientos"
        If sentfuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")

        Else
            AbreForm(nuevoFormulario)
            If sentfuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", nuevoFormulario.cmdMostrar, EmpCodigo) = False Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Empty handler: clicking this item has no effect.
    ''' </summary>
    Private Sub ToolStripMenuItem2_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem2.Click

    End Sub
End Class
End Namespace
