Imports System.IO
Namespace Integracion_Contable
Partial Public Class MDIIntegracion
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Opens the reversal screen for return entries under "Reversion de Asientos de Devolución",
    ''' written without the accent that the general reversal entry uses. The two are therefore
    ''' separate access rights.
    ''' </summary>
    Private Sub MenuItem26_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The form object is created before the access check, so its constructor runs even when
        ' access is then denied.
        Dim objReversionAsientos As New ReversionAsientosDevolucion
        ModuloCodigo = "Reversion de Asientos de Devolución"
        Dim habilitacion As Long
        ' The returned number is compared only with 0. Zero denies with a message, and any other
        ' value opens the screen through AbreForm. The same shape repeats in each handler below,
        ' and ModuloCodigo keeps the last text assigned.
        habilitacion = sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas)
        If (habilitacion = 0) Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(objReversionAsientos)
        End If
    End Sub
    ''' <summary>
    ''' Sales-to-stock integration. No report-permission step follows, so the access check alone
    ''' decides.
    ''' </summary>
    Private Sub StockToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StockToolStripMenuItem1.Click
        Dim objIntegracionContableVentas As New frmIntegracionContableVentas
        ModuloCodigo = "Integración de Ventas - Stock"
        Dim habilitacion As Long
        habilitacion = sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas)
        If (habilitacion = 0) Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(objIntegracionContableVentas)
        End If
    End Sub
    ''' <summary>
    ''' Clients integration uses its own module code, separate from the stock entry above, so a user
    ''' can hold either right alone.
    ''' </summary>
    Private Sub ClientesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClientesToolStripMenuItem.Click
        Dim objIntegracionContableVentas As New frmIntegracionContableVentasEnClientes
        ModuloCodigo = "Integración de Ventas - Clientes"
        Dim habilitacion As Long
        habilitacion = sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas)
        If (habilitacion = 0) Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(objIntegracionContableVentas)
        End If
    End Sub
    ''' <summary>
    ''' The module code "Costos de Ventas" is the same text that IntegracionDatos looks up as a
    ''' MODULOS description when it runs integration 7.
    ''' </summary>
    Private Sub CostosToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CostosToolStripMenuItem.Click
        Dim objIntegracionContableVentas As New frmIntegracionContableVentasCostos
        ModuloCodigo = "Costos de Ventas"
        Dim habilitacion As Long
        habilitacion = sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas)
        If (habilitacion = 0) Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(objIntegracionContableVentas)
        End If
    End Sub
    ''' <summary>
    ''' Balanced-feed production orders. Only the access check applies here.
    ''' </summary>
    Private Sub MenuItem40_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim objOrdenProduccionBalanceados As New OrdenProduccionBalanceados
        ModuloCodigo = "Orden de Producción de Balanceados"
        Dim habilitacion As Long
        habilitacion = sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas)
        If (habilitacion = 0) Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(objOrdenProduccionBalanceados)
        End If
    End Sub
    ''' <summary>
    ''' Opens TransferenciasProductos under the same module code as the transfers entry in the
    ''' purchases and adjustments menu, so one access right governs both paths.
    ''' </summary>
    Private Sub LocalesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim objTransferenciasProductos As New TransferenciasProductos
        ModuloCodigo = "Transferencias de Productos"
        Dim habilitacion As Long
        habilitacion = sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas)
        If (habilitacion = 0) Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(objTransferenciasProductos)
        End If
    End Sub
    ''' <summary>
    ''' Despite its name, this opens ProduccionMatadero under "Producción de Matadero". The control
    ''' report for the same operations uses a separate code in
    ''' ProducciónMataderoToolStripMenuItem_Click.
    ''' </summary>
    Private Sub DevolucionesDeComprasToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim objProduccionMatadero As New ProduccionMatadero
        ModuloCodigo = "Producción de Matadero"
        Dim habilitacion As Long
        habilitacion = sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas)
        If (habilitacion = 0) Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(objProduccionMatadero)
        End If
    End Sub
    ''' <summary>
    ''' Credit-type account ranges. After opening, report permissions are applied to the form's
    ''' cmdMostrar. A False result only shows a message, and the form stays open.
    ''' </summary>
    Private Sub TipoDeCréditoToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TipoDeCréditoToolStripMenuItem.Click
        Dim objRangoCtaContableTipoCredito As New RangoCtaContableTipoCredito
        ModuloCodigo = "Cuentas Contables de Tipos de Créditos"
        Dim habilitacion As Long
        habilitacion = sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas)
        If (habilitacion = 0) Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(objRangoCtaContableTipoCredito)
            If Not sentFuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", objRangoCtaContableTipoCredito.cmdMostrar, EmpCodigo) Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the credit-type entry with its own module code; the permission result again targets
    ''' cmdMostrar.
    ''' </summary>
    Private Sub TipoDeDébitoToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TipoDeDébitoToolStripMenuItem.Click
        Dim objRangoCtaContableTipoDebito As New RangoCtaContableTipoDebito
        ModuloCodigo = "Cuentas Contables de Tipos de Débitos"
        Dim habilitacion As Long
        habilitacion = sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas)
        If (habilitacion = 0) Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(objRangoCtaContableTipoDebito)
            If Not sentFuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", objRangoCtaContableTipoDebito.cmdMostrar, EmpCodigo) Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub
    ''' <summary>
    ''' General entry reversal under "Reversión de Asientos", with the accent, which is distinct
    ''' from the return-entry reversal code.
    ''' </summary>
    Private Sub ReversiónDeAsientosToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ReversiónDeAsientosToolStripMenuItem.Click
        Dim objReversionAsientos As New ReversionAsientos
        ModuloCodigo = "Reversión de Asientos"
        Dim habilitacion As Long
        habilitacion = sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas)
        If (habilitacion = 0) Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(objReversionAsientos)
        End If
    End Sub
    Private Sub SistemaToolStripMenuItem_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SistemaToolStripMenuItem.Click
        ' A new configuration form is built on each click; the local variable shares the type's
        ' name.
        Dim Configuracion As New Configuracion
        ModuloCodigo = "Configuración"
        Dim habilitacion As Long
        habilitacion = sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas)
        If (habilitacion = 0) Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            ' Shown modally with ShowDialog instead of AbreForm, so this handler waits until the
            ' dialog closes.
            Configuracion.ShowDialog()
        End If
    End Sub
    Private Sub VerificarActualizacionesToolStripMenuItem_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles VerificarActualizacionesToolStripMenuItem.Click
        ' Only users whose UsuNivel is 1 get the update check. For any other level the click does
        ' nothing and shows no message.
        If UsuNivel = 1 Then
            Dim HTTPRequest As System.Net.HttpWebRequest = Nothing
            Dim web As Net.WebClient
            Dim ruta As String = ""
            Dim rutaRemota As String = ""
            Try
                Me.Refresh()
                Me.Cursor = Cursors.WaitCursor
                ' The form stays disabled for the whole check and download. The outer Finally
                ' re-enables it and restores the cursor after errors and on each Exit Sub path.
                Me.Enabled = False
                'verificar internet
                Try
                    ' This first request only checks that the update server answers. A
                    ' WebException, from no connection or an error status, shows the connection
                    ' message and leaves.
                    HTTPRequest = CType(System.Net.HttpWebRequest.Create("http://updates.example/app/"), System.Net.HttpWebRequest)
                    HTTPRequest.KeepAlive = False
                    HTTPRequest.GetResponse()
                    If Not HTTPRequest.HaveResponse Then
                        MsgBox("No se pudo realizar la conección con el Servidor de actualizaciones." & vbCrLf & _
                        "Verfique si está conectado a Internet.", vbInformation, "Update")
                        Exit Sub
                    End If
                Catch ex As System.Net.WebException
                    MsgBox("No se pudo realizar la conección con el Servidor de actualizaciones." & vbCrLf & _
                       "Verfique si está conectado a Internet.")
                    Exit Sub
                Finally
                    ' Runs after the probe succeeds and also on the Exit Sub paths above, because
                    ' Finally runs before the method returns.
                    HTTPRequest.Abort()
                End Try
                'descarga del archivo
                Try
                    Dim FileName As String
                    ' The second request checks for the archive itself, and its success is taken
                    ' to mean an update is available. An error status such as a missing file
                    ' raises a WebException, which the catch below reports as no updates.
                    rutaRemota = "http://updates.example/app/IntegracionContable.rar"
                    ' The archive is saved next to the running assembly. DownloadFile overwrites
                    ' any earlier file of the same name.
                    ruta = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location) & "\IntegracionContable.rar"
                    HTTPRequest = CType(System.Net.HttpWebRequest.Create(rutaRemota), System.Net.HttpWebRequest)
                    HTTPRequest.KeepAlive = True
                    HTTPRequest.GetResponse()
                    If HTTPRequest.HaveResponse Then

                        If MsgBox("Existen actualizaciones disponibles." & vbCrLf & _
                        "¿Desea descargar la actualización?", vbQuestion + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            MsgBox("El sistema pasará al estado de espera hasta completar la descarga." & vbCrLf & _
                           "Este proceso puede tardar unos minutos.", vbInformation, "Update")

                            Me.Refresh()
                            ' The window is minimized during DownloadFile, which blocks this
                            ' thread until the file is written. It is then maximized, whatever its
                            ' earlier state.
                            Me.WindowState = FormWindowState.Minimized
                            web = New Net.WebClient
                            web.DownloadFile(rutaRemota, ruta)
                            Me.WindowState = FormWindowState.Maximized
                            MsgBox("Descarga completada. Reinicie el sistema", vbInformation)
                            'descomprimir
                            Try
                                ' Builds a command line that runs UnRar from the application
                                ' folder: e extracts, -ep drops the stored folders, -o+ overwrites
                                ' existing files and -x*.jpg skips JPEG files. The archive path is
                                ' quoted so that spaces survive.
                                FileName = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location) & "\UnRar e -ep -o+ " & """" & ruta & """" & " -x*.jpg"
                                ' Shell starts the extractor hidden and returns without waiting,
                                ' and the End that follows stops this application at once.
                                Shell(FileName, AppWinStyle.Hide)
                                End
                            Catch ex As Exception
                                ' Reached only if Shell throws, for example when the extractor
                                ' cannot be started. The downloaded archive stays in place.
                                MsgBox("No se pudo descomprimir el archivo", MsgBoxStyle.Information, "Sistema")
                            End Try
                        Else
                            ' Declining skips the download, and Exit Sub still runs both Finally
                            ' blocks.
                            Exit Sub
                        End If
                    Else

                        MsgBox("No existen actualizaciones disponibles")
                    End If
                Catch ex As System.Net.WebException
                    ' Any WebException from the archive request or the download ends up here.
                    MsgBox("No existen actualizaciones disponibles")
                Finally
                    HTTPRequest.Abort()
                End Try
            Catch ex As Exception
                ' Failures that are not WebExceptions show their own message here.
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Update")
            Finally
                Me.Enabled = True
                Me.Cursor = Cursors.Default
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Despite its name, this opens Ajustes under "Ajustes", the same code used by the adjustments
    ''' entry in the other menu file.
    ''' </summary>
    Private Sub TransferenciasToolStripMenuItem_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim objAjustes As New Ajustes
        ModuloCodigo = "Ajustes"
        Dim habilitacion As Long
        habilitacion = sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas)
        If (habilitacion = 0) Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(objAjustes)
        End If
    End Sub
    ''' <summary>
    ''' Opens frmIntegracionContableCompras without setting comprasLocales or comprasImportaciones,
    ''' so the form gets whatever values the last local or imports entry left.
    ''' </summary>
    Private Sub MenuItem36_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim objIntegracionContableCompras As New frmIntegracionContableCompras
        ModuloCodigo = "Integración de Compras - Stock"
        Dim habilitacion As Long
        habilitacion = sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas)
        If (habilitacion = 0) Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(objIntegracionContableCompras)
        End If
    End Sub
    ''' <summary>
    ''' Bank deposits integration. Only the access check applies.
    ''' </summary>
    Private Sub DepósitosToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DepósitosToolStripMenuItem.Click
        Dim objIntegracionContableBanco As New frmIntegracionContableBancos
        ModuloCodigo = "Depósitos"
        Dim habilitacion As Long
        habilitacion = sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas)
        If (habilitacion = 0) Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(objIntegracionContableBanco)
        End If
    End Sub
    ''' <summary>
    ''' Bank cheques integration, under a code separate from "Control de Cheques" used for its
    ''' control report.
    ''' </summary>
    Private Sub ChequesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChequesToolStripMenuItem.Click
        Dim objIntegracionContableBancoCheque As New frmIntegracionContableBancosCheques
        ModuloCodigo = "Cheques"
        Dim habilitacion As Long
        habilitacion = sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas)
        If (habilitacion = 0) Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(objIntegracionContableBancoCheque)
        End If
    End Sub
    ''' <summary>
    ''' Purchases-to-suppliers integration. Its module code differs from the stock one only in the
    ''' suffix, so the two are separate rights.
    ''' </summary>
    Private Sub ProveedoresToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ProveedoresToolStripMenuItem.Click
        Dim objIntegracionContableProveedor As New frmIntegracionContableComprasProveedores
        ModuloCodigo = "Integración de Compras - Proveedores"
        Dim habilitacion As Long
        habilitacion = sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas)
        If (habilitacion = 0) Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(objIntegracionContableProveedor)
        End If
    End Sub
    ''' <summary>
    ''' "Control de Costos de Ventas" is separate from the "Costos de Ventas" integration code, so
    ''' viewing the report and running the integration are separate rights.
    ''' </summary>
    Private Sub CostosDeVentasToolStripMenuItem_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CostosDeVentasToolStripMenuItem.Click
        Dim objControlCostoVenta As New ControlCostoVenta
        ModuloCodigo = "Control de Costos de Ventas"
        Dim habilitacion As Long
        habilitacion = sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas)
        If (habilitacion = 0) Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(objControlCostoVenta)
            ' Report permissions are applied to cmdMostrar only after AbreForm has shown the form.
            ' A False result shows a message and leaves the form open.
            If Not sentFuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", objControlCostoVenta.cmdMostrar, EmpCodigo) Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Advance crediting. Permissions are applied to cmdIntegrar instead of cmdMostrar, as for the
    ''' salary integration entries.
    ''' </summary>
    Private Sub AcreditaciónDeAnticipoToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AcreditaciónDeAnticipoToolStripMenuItem.Click
        Dim objAcreditaciónActicipo As New frmIntegracionAcreditacionActicipo
        ModuloCodigo = "Acreditación de Anticipo"
        Dim habilitacion As Long
        habilitacion = sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas)
        If (habilitacion = 0) Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(objAcreditaciónActicipo)
            If Not sentFuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", objAcreditaciónActicipo.cmdIntegrar, EmpCodigo) Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Advance settlement follows the same pattern: permissions go to cmdIntegrar after the form
    ''' opens.
    ''' </summary>
    Private Sub LiquidaciónDeAnticipoToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LiquidaciónDeAnticipoToolStripMenuItem.Click
        Dim objLiquidaciónActicipo As New frmIntegracionLiquidacionActicipo
        ModuloCodigo = "Liquidación de Anticipo"
        Dim habilitacion As Long
        habilitacion = sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas)
        If (habilitacion = 0) Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(objLiquidaciónActicipo)
            If Not sentFuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", objLiquidaciónActicipo.cmdIntegrar, EmpCodigo) Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Collections control report. The permission result targets cmdMostrar.
    ''' </summary>
    Private Sub CobrosAClientesToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CobrosAClientesToolStripMenuItem1.Click
        Dim objControlCobroCliente As New ControlCobroClientes
        ModuloCodigo = "Control de Cobros a Clientes"
        Dim habilitacion As Long
        habilitacion = sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas)
        If (habilitacion = 0) Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(objControlCobroCliente)
            If Not sentFuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", objControlCobroCliente.cmdMostrar, EmpCodigo) Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sales-returns control report. Its screen filters on D.FECHADEVOLUCION and on the count of
    ''' MOVIASIENTOMOVI.CODDEVOLUCION rows.
    ''' </summary>
    Private Sub DevolucionesDeVentasToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DevolucionesDeVentasToolStripMenuItem1.Click
        Dim objControlDevolucionVenta As New ControlDevolucionVentas
        ModuloCodigo = "Control de Devoluciones de Ventas"
        Dim habilitacion As Long
        habilitacion = sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas)
        If (habilitacion = 0) Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(objControlDevolucionVenta)
            If Not sentFuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", objControlDevolucionVenta.cmdMostrar, EmpCodigo) Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Cheques control report. The permission result targets cmdMostrar.
    ''' </summary>
    Private Sub ChequesToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChequesToolStripMenuItem1.Click
        Dim objControlBancoCheque As New ControlBancoCheques
        ModuloCodigo = "Control de Cheques"
        Dim habilitacion As Long
        habilitacion = sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas)
        If (habilitacion = 0) Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(objControlBancoCheque)
            If Not sentFuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", objControlBancoCheque.cmdMostrar, EmpCodigo) Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Supplier-payments control report. The permission result targets cmdMostrar.
    ''' </summary>
    Private Sub PagosAProveedoresToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PagosAProveedoresToolStripMenuItem1.Click
        Dim objControlPagoProveedores As New ControlPagoProveedores
        ModuloCodigo = "Control de Pagos a Proveedores"
        Dim habilitacion As Long
        habilitacion = sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas)
        If (habilitacion = 0) Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(objControlPagoProveedores)
            If Not sentFuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", objControlPagoProveedores.cmdMostrar, EmpCodigo) Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Production-order control report. Its module code is distinct from the one for the order
    ''' screen itself.
    ''' </summary>
    Private Sub OrdenDeProducciónToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OrdenDeProducciónToolStripMenuItem.Click
        Dim objControlOrdenProduccion As New ControlOrdenProduccion
        ModuloCodigo = "Control de Orden de Producción"
        Dim habilitacion As Long
        habilitacion = sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas)
        If (habilitacion = 0) Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(objControlOrdenProduccion)
            If Not sentFuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", objControlOrdenProduccion.cmdMostrar, EmpCodigo) Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Slaughterhouse production control report. Its code differs from "Producción de Matadero", so
    ''' access to each is granted separately.
    ''' </summary>
    Private Sub ProducciónMataderoToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ProducciónMataderoToolStripMenuItem.Click
        Dim objControlProduccionMatadero As New ControlProduccionMatadero
        ModuloCodigo = "Control de Producción de Matadero"
        Dim habilitacion As Long
        habilitacion = sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas)
        If (habilitacion = 0) Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(objControlProduccionMatadero)
            If Not sentFuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", objControlProduccionMatadero.cmdMostrar, EmpCodigo) Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Deposits control report. The permission result targets cmdMostrar.
    ''' </summary>
    Private Sub DepósitosToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DepósitosToolStripMenuItem1.Click
        Dim objControlBancoDeposito As New ControlBancoDeposito
        ModuloCodigo = "Control de Depósitos"
        Dim habilitacion As Long
        habilitacion = sentFuncion.Entrar_OpciondeMenu(UsuCodigo, ModuloCodigo, EmpCodigo, NumSistemas)
        If (habilitacion = 0) Then
            MsgBox("Acceso Denegado", MsgBoxStyle.Critical, "Control de Acceso")
        Else
            AbreForm(objControlBancoDeposito)
            If Not sentFuncion.Otorgarpermisos_reportes(ModuloCodigo, NumSistemas, UsuCodigo, "MODULOS", "USUARIO", "SISTEMAS", "MODULOUSUARIO", objControlBancoDeposito.cmdMostrar, EmpCodigo) Then
                MsgBox("Usuario no tiene Permiso", MsgBoxStyle.Information, "Error")
            End If
        End If
    End Sub

End Class
End Namespace
