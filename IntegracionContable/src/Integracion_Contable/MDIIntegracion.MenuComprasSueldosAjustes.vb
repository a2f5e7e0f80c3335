' Handles menu clicks for the adjustment, transfer, payroll and purchase integration screens, and
' every handler follows one pattern. It builds the screen, sets the shared ModuloCodigo to the
' module's name, and asks sentFuncion.Entrar_OpciondeMenu whether the current user (UsuCodigo,
' EmpCodigo, NumSistemas) may enter. On denial it shows a message; otherwise it opens the screen
' through AbreForm. Several handlers then make a second check with Otorgarpermisos_reportes
' against one of the opened screen's buttons, and the two purchase handlers first set the shared
' comprasLocales and comprasImportaciones flags.
Imports MetroFramework.Components
Imports MetroFramework
Imports System.Net.Mail
Imports MetroFramework.Controls
Imports Reportes
Imports System.Drawing.Printing

Namespace Integracion_Contable
Partial Public Class MDIIntegracion
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Opens the adjustment control screen; ModuloCodigo is assigned before both permission calls
    ''' because both receive the same module name through it.
    ''' </summary>
    Private Sub AjustesToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AjustesToolStripMenuItem1.Click
        Dim ajuste As New ControlAjuste
        ModuloCodigo = "Control de Ajustes"
        ' A return of 0 is the only value treated as denial; any other value lets the screen open.
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(ajuste)
            ' The button check runs after AbreForm, so a user lacking this permission still sees
            ' the screen and then gets the notice. The table names passed here are the same fixed
            ' literals in every handler that makes this check.
            If Not sentFuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", ajuste.cmdMostrar, EmpCodigo) Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as the adjustment control handler, checking the transfer screen's cmdMostrar
    ''' button after opening it.
    ''' </summary>
    Private Sub TransferenciasToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TransferenciasToolStripMenuItem1.Click
        Dim transferencia As New ControlTransferencia
        ModuloCodigo = "Control de Transferencias"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(transferencia)
            If Not sentFuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", transferencia.cmdMostrar, EmpCodigo) Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Payroll provision screen; unlike the control screens, the follow-up check is made against
    ''' cmdIntegrar instead of cmdMostrar.
    ''' </summary>
    Private Sub ProvisionDeSueldoToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ProvisionDeSueldoToolStripMenuItem.Click
        Dim provision As New frmIntegracionProvisionSueldo
        ModuloCodigo = "Provisión de Sueldo"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(provision)
            If Not sentFuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", provision.cmdIntegrar, EmpCodigo) Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Monthly payroll settlement follows the provision handler exactly, including the check on
    ''' cmdIntegrar.
    ''' </summary>
    Private Sub LiquidaciónDeSueldoToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LiquidaciónDeSueldoToolStripMenuItem.Click
        Dim liquidacion As New frmIntegracionLiquidacionMensual
        ModuloCodigo = "Liquidación Mensual"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(liquidacion)
            If Not sentFuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", liquidacion.cmdIntegrar, EmpCodigo) Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub


    ''' <summary>
    ''' Opens the purchase-return integration form with only the menu-entry check and no follow-up
    ''' button check.
    ''' </summary>
    Private Sub DevolucionesDeComprasToolStripMenuItem_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DevolucionesDeComprasToolStripMenuItem.Click
        Dim devolucion As New frmIntegracionContableDevolucionCompra
        ModuloCodigo = "Devoluciones de Compras"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(devolucion)
        End If
    End Sub

    ''' <summary>
    ''' Uses the same module name, "Devoluciones de Compras", as the handler above, so the same
    ''' menu-entry permission decides whether either screen opens; only this one adds the cmdMostrar
    ''' check.
    ''' </summary>
    Private Sub DevolucionesDeComprasToolStripMenuItem1_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DevolucionesDeComprasToolStripMenuItem1.Click
        Dim controlIntegracionDevolucionCompra As New ControlDevolucionCompras
        ModuloCodigo = "Devoluciones de Compras"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(controlIntegracionDevolucionCompra)
            If Not sentFuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", controlIntegracionDevolucionCompra.cmdMostrar, EmpCodigo) Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Product transfers make only the menu-entry check before opening.
    ''' </summary>
    Private Sub TransferenciasToolStripMenuItem_Click_3(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TransferenciasToolStripMenuItem.Click
        Dim transferencias As New TransferenciasProductos
        ModuloCodigo = "Transferencias de Productos"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(transferencias)
        End If
    End Sub


    ''' <summary>
    ''' Adjustments screen with only the menu-entry check; its module name "Ajustes" differs from
    ''' "Control de Ajustes" used by the control screen.
    ''' </summary>
    Private Sub AjustesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AjustesToolStripMenuItem.Click
        Dim ajuste As New Ajustes
        ModuloCodigo = "Ajustes"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(ajuste)
        End If
    End Sub

    Private Sub LocalesToolStripMenuItem_Click_2(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LocalesToolStripMenuItem.Click
        Dim compras As New frmIntegracionContableCompras
        ' The flags are set before the access check, so they hold 1 and 0 even when access is
        ' denied and the form is never opened.
        comprasLocales = 1
        comprasImportaciones = 0
        ' The local and import handlers share this module name, so the same permission decides
        ' both.
        ModuloCodigo = "Integración de Compras - Stock"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(compras)
        End If
    End Sub

    Private Sub ImportacionesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ImportacionesToolStripMenuItem.Click
        Dim compras As New frmIntegracionContableCompras
        ' Mirror of the local case with the flags swapped: comprasLocales 0 and
        ' comprasImportaciones 1, assigned before the check just as there.
        comprasLocales = 0
        comprasImportaciones = 1
        ModuloCodigo = "Integración de Compras - Stock"
        If sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas) = 0 Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(compras)
        End If
    End Sub

End Class
End Namespace
