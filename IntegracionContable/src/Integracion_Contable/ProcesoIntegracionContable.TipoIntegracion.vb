Imports System.Data.SqlClient
Imports Integracion_Contable.BD
Imports Integracion_Contable.WelriTix
Imports Integracion_Contable.sentVerificaCuentasContables
Imports Integracion_Contable.NumericoALetras
Imports Integracion_Contable.Fecha
Imports Integracion_Contable.WinPopup
Imports Integracion_Contable.SentIva
Imports Integracion_Contable.TalnoTec
Imports Integracion_Contable.SentConfiguracion
Imports Integracion_Contable.TextConta
Imports Integracion_Contable.SentAuditoria
Imports Integracion_Contable.SentModulos
Imports Integracion_Contable.sentCotizacion
Imports Integracion_Contable.SentMoneda
Imports Integracion_Contable.TxtMoneda
Imports Integracion_Contable.SentUsuarios
Imports Integracion_Contable.SentSistemas
Imports Integracion_Contable.sentUsuario


Namespace Integracion_Contable
Partial Public Class ProcesoIntegracionContable
    Inherits System.Windows.Forms.Form

#Region " Validar Tipos de Integraciones "

    ''' <summary>
    ''' Runs the account checks for each ticked transaction kind in the order written here, not in
    ''' checkbox-number order: bank credits (CheckBox9) come before bank debits (CheckBox8). Each
    ''' check that returns rows shows the confirmation dialog. Cancel on any of them ends the method
    ''' at once, so later checks are skipped and ProcesarIntegracion never runs. Any other result
    ''' moves on to the next check. If nothing is ticked, or no check returns rows, processing
    ''' starts without showing any dialog.
    ''' </summary>
    Private Sub TipoIntegracion()
        Dim ds As New DataSet
        ' One dialog instance is reused for every check. Each block sets its title, both messages,
        ' the grid caption, the style and the data source before showing it again. It is disposed
        ' on the Cancel exits and before processing starts.
        Dim frm As New frmConfirmaIntegracion

        ' MakeTable is called here once, ahead of ArmarCondicion, and again before many single
        ' checks further down. Checks with no MakeTable call before them run straight after the
        ' previous check's dialog closes.
        MakeTable()
        ' condiciones must be built before the first check. Each module replaces the FECHA token
        ' with its own date column, for example C.FECHACOMPRA for purchases and V.FECHAVENTA for
        ' sales. String.Replace changes every occurrence, so the token must appear in condiciones
        ' only where a date column belongs.
        ArmarCondicion()

        ' Stock purchases run four checks in a fixed order: suppliers, product merchandise
        ' accounts, payment forms, then cash purchases with no payment form. All four pass the
        ' filter with FECHA turned into C.FECHACOMPRA.
        If CheckBox1.Checked = True Then
            ' Every verifier in this method takes Principal.EmpCodigo as its first argument and a
            ' filter string as its second. The returned table drives both the row test and the
            ' grid.
            dt = VerificaCuentasContables.VerificaProveedoresCompraStock(Principal.EmpCodigo, condiciones.Replace("FECHA", "C.FECHACOMPRA"))
            ' Zero rows means nothing is missing for this check, so no dialog appears and control
            ' drops straight to the next query. Because the Cancel test sits inside this If, a
            ' result left over from an earlier dialog is never tested again here.
            If dt.Rows.Count > 0 Then
                ' The shared dialog is relabelled in this order: window title, warning, question,
                ' grid caption, then MakeStyleSaldo. Only after that is the returned table bound
                ' as the grid's data source. Every block below repeats this order.
                frm.Text = "Proveedores" : frm.lblAtencion.Text = "Estos Proveedores no poseen una cuenta contable asignada, y sus facturas no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Proveedores - Compras de Stock" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                ' Clearing the rows after the modal dialog closes empties the list the grid
                ' showed. The next check assigns dt again from its own verifier.
                frm.ShowDialog() : dt.Rows.Clear()
                ' Cancel abandons the whole integration, not only the purchase module. No
                ' confirmation given earlier in this run is kept.
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
            ' Cuentas de Productos
            dt = VerificaCuentasContables.VerificaProductosCompras(Principal.EmpCodigo, condiciones.Replace("FECHA", "C.FECHACOMPRA"))
            ' A list here means products lacking a merchandise account. The warning says their
            ' invoices stay out of the run if the user continues.
            If dt.Rows.Count > 0 Then
                frm.Text = "Productos" : frm.lblAtencion.Text = "Estos Productos no poseen una cuenta de mercaderia asignada, y sus facturas no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Productos - Compras de Stock" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                ' ShowDialog blocks until the user closes the dialog, so the row clear and the
                ' result test below only run after a choice has been made.
                frm.ShowDialog() : dt.Rows.Clear()
                ' For example, with products listed here, Cancel disposes the dialog and returns
                ' at once. Neither the payment-form checks nor any later ticked box is queried.
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
            ' Cuentas de Forma de Pago
            dt = VerificaCuentasContables.VerificaFormaPagoCompras(Principal.EmpCodigo, condiciones.Replace("FECHA", "C.FECHACOMPRA"))
            ' This checks payment-form accounts for stock purchases. The warning names the
            ' invoices paid with those forms as the ones left out.
            If dt.Rows.Count > 0 Then
                ' Example: with only CheckBox1 ticked and rows in all four purchase lists, the
                ' user sees four dialogs in turn and must avoid Cancel in each one to reach
                ' ProcesarIntegracion.
                frm.Text = "Forma de Pago" : frm.lblAtencion.Text = "Estas Formas de Pago no poseen una cuenta contable asignada, las facturas con estas formas de pago no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Forma de Pago - Compras de Stock" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                ' Closing with any result other than Cancel goes on to the cash-purchase check
                ' below.
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
            ' This check only warns that cash purchases with no payment form will not post
            ' correctly. Accepting still continues with those purchases in the run.
            dt = VerificaCuentasContables.VerificaContadoFormaPagoCompras(Principal.EmpCodigo, condiciones.Replace("FECHA", "C.FECHACOMPRA"))
            ' An empty table here means every cash purchase in the filtered range has a payment
            ' form, and the stock-purchase block ends without this dialog.
            If dt.Rows.Count > 0 Then
                frm.Text = "Compras Contado" : frm.lblAtencion.Text = "Estas Compras Contado no tienen forma de pago indicada, no se integraran correctamente..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Compra Contado sin Forma de Pago - Compras de Stock" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                ' This is the last stock-purchase exit. Passing it means each of the four purchase
                ' lists was either empty or not cancelled.
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
        End If

        ' Supplier purchases run two checks on C.FECHACOMPRA: supplier accounts, then expense-type
        ' accounts. CheckBox12 further down calls the same two verifiers with the same filter.
        If CheckBox2.Checked = True Then
            ' This is VerificaProveedoresCompras, a different verifier from the
            ' VerificaProveedoresCompraStock call used for stock purchases, although the warning
            ' text is the same.
            dt = VerificaCuentasContables.VerificaProveedoresCompras(Principal.EmpCodigo, condiciones.Replace("FECHA", "C.FECHACOMPRA"))
            If dt.Rows.Count > 0 Then
                ' Only the grid caption tells this list apart from the stock-purchase supplier
                ' list, since the title and warning match.
                frm.Text = "Proveedores" : frm.lblAtencion.Text = "Estos Proveedores no poseen una cuenta contable asignada, y sus facturas no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Proveedores - Compras de Proveedores" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
            ' Cuentas de Tipos de Gastos
            dt = VerificaCuentasContables.VerificaTipoGastoCompra(Principal.EmpCodigo, condiciones.Replace("FECHA", "C.FECHACOMPRA"))
            ' Expense types with no account keep their invoices out of the run, per the warning.
            If dt.Rows.Count > 0 Then
                frm.Text = "Tipos de Gastos" : frm.lblAtencion.Text = "Estos Tipos de Gastos no poseen una cuenta contable asignada, y sus facturas no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Tipos de Gastos - Compras de Proveedores" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                ' Cancel here also drops any confirmation already given for stock purchases in the
                ' same run, because nothing reaches ProcesarIntegracion.
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
        End If

        ' Stock sales run four checks on V.FECHAVENTA: clients, voucher types, products, then
        ' payment forms per cash box. MakeTable runs before the voucher check and MakeTableCaja
        ' before the cash-box check.
        If CheckBox3.Checked = True Then
            ' Stock sales and supplier sales (CheckBox4) call the same client lookup with the same
            ' filter. With both boxes ticked, the same list can be shown and confirmed twice.
            dt = VerificaCuentasContables.VerificaClientes(Principal.EmpCodigo, condiciones.Replace("FECHA", "V.FECHAVENTA"))
            ' Client accounts are checked first for stock sales, before any voucher or product
            ' list.
            If dt.Rows.Count > 0 Then
                frm.Text = "Clientes" : frm.lblAtencion.Text = "Estos Clientes no poseen una cuenta contable asignada, y sus facturas no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Clientes - Ventas Stock" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                ' Cancel on the client list means the voucher, product and cash-box checks for
                ' stock sales never run.
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
            ' Cuentas de Comprobantes
            MakeTable()
            ' Voucher types for stock sales use VerificaComprobantesVentas. Supplier sales below
            ' use VerificaComprobantesVentasClientes instead.
            dt = VerificaCuentasContables.VerificaComprobantesVentas(Principal.EmpCodigo, condiciones.Replace("FECHA", "V.FECHAVENTA"))
            If dt.Rows.Count > 0 Then
                frm.Text = "Tipos de Comprobantes" : frm.lblAtencion.Text = "Estos Tipos de Comprobantes no poseen una cuenta contable asignada, y sus facturas no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Tipos de Comprobantes - Ventas Stock" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
            ' Cuentas de Productos
            dt = VerificaCuentasContables.VerificaProductosVentas(Principal.EmpCodigo, condiciones.Replace("FECHA", "V.FECHAVENTA"))
            ' The missing account here is the product's sales account, not the merchandise account
            ' checked for purchases.
            If dt.Rows.Count > 0 Then
                frm.Text = "Productos" : frm.lblAtencion.Text = "Estos Productos no poseen una cuenta de venta asignada, y sus facturas no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Productos - Ventas Stock" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                ' After this exit, MakeTableCaja runs before the cash-box query.
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
            ' Cuentas de Formas de Cobro Por Caja
            MakeTableCaja()
            ' Payment forms here are checked against the cash box. Per the message, a form with no
            ' account for its cash box keeps the invoice out of the run.
            dt = VerificaCuentasContables.VerificaFormaDeCobroVentasCaja(Principal.EmpCodigo, condiciones.Replace("FECHA", "V.FECHAVENTA"))
            ' MakeTableCaja, not MakeTable, is called just before this query. It is the only
            ' MakeTableCaja call in the method.
            If dt.Rows.Count > 0 Then
                ' Unlike the three earlier stock-sales captions, this grid caption carries no
                ' module suffix.
                frm.Text = "Forma de Cobro" : frm.lblAtencion.Text = "Estas Formas de Cobros no poseen una cuenta contable asignada por Caja, y sus facturas no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Forma de Cobro" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
        End If

        ' Supplier sales run two checks on V.FECHAVENTA: clients, then voucher types. Ticking both
        ' CheckBox3 and CheckBox4 can show up to six sales dialogs.
        If CheckBox4.Checked = True Then
            ' Same query and filter as the stock-sales client check, so the list can repeat when
            ' both boxes are ticked.
            dt = VerificaCuentasContables.VerificaClientes(Principal.EmpCodigo, condiciones.Replace("FECHA", "V.FECHAVENTA"))
            If dt.Rows.Count > 0 Then
                frm.Text = "Clientes" : frm.lblAtencion.Text = "Estos Clientes no poseen una cuenta contable asignada, y sus facturas no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Clientes - Ventas Proveedores" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                ' Cancel here also skips the supplier-sales voucher check below.
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
            ' Cuentas de Comprobantes
            MakeTable()
            ' VerificaComprobantesVentasClientes is the voucher check used only by this box.
            ' MakeTable runs right before it, as in the stock-sales block.
            dt = VerificaCuentasContables.VerificaComprobantesVentasClientes(Principal.EmpCodigo, condiciones.Replace("FECHA", "V.FECHAVENTA"))
            If dt.Rows.Count > 0 Then
                frm.Text = "Tipos de Comprobantes" : frm.lblAtencion.Text = "Estos Tipos de Comprobantes no poseen una cuenta contable asignada, y sus facturas no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Tipos de Comprobantes- Ventas Proveedores" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
        End If

        ' Sales costs run two product checks on V.FECHAVENTA: cost account first, then merchandise
        ' account. Both dialogs share the title Productos and the caption Productos - Ventas
        ' Costos, so only the warning tells them apart.
        If CheckBox5.Checked = True Then
            dt = VerificaCuentasContables.VerificaCuentaCostoMercaderiaVentas(Principal.EmpCodigo, condiciones.Replace("FECHA", "V.FECHAVENTA"))
            If dt.Rows.Count > 0 Then
                frm.Text = "Productos" : frm.lblAtencion.Text = "Estos Productos no poseen una cuenta de costo asignada, y sus facturas no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Productos - Ventas Costos" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                ' Cancel on the cost-account list stops before the merchandise-account list is
                ' queried.
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
            ' Cuentas de Productos
            dt = VerificaCuentasContables.VerificaCuentaMercaderiaProductosVentas(Principal.EmpCodigo, condiciones.Replace("FECHA", "V.FECHAVENTA"))
            ' This merchandise-account query, VerificaCuentaMercaderiaProductosVentas, is separate
            ' from the sales-account check VerificaProductosVentas used for stock sales.
            If dt.Rows.Count > 0 Then
                frm.Text = "Productos" : frm.lblAtencion.Text = "Estos Productos no poseen una cuenta de mercaderia asignada, y sus facturas no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Productos - Ventas Costos" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
        End If

        ' Integracion de Cobranzas
        If CheckBox6.Checked = True Then
            ' Cuentas de Clientes
            MakeTable()
            ' Collections run three checks on CO.FECHACOBRO, each preceded by MakeTable: clients,
            ' payment forms per cash box, then receipts with no cash entry. The warnings here
            ' speak of receipts, not invoices.
            dt = VerificaCuentasContables.VerificaClientesCobranza(Principal.EmpCodigo, condiciones.Replace("FECHA", "CO.FECHACOBRO"))
            If dt.Rows.Count > 0 Then
                frm.Text = "Clientes" : frm.lblAtencion.Text = "Estos Clientes no poseen una cuenta contable asignada, y sus recibos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Clientes" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                ' Cancel on clients means the cash-box and cash-entry checks are never queried.
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
            ' Cuentas de Forma de Cobro
            MakeTable()
            ' Per its message, this check flags payment forms with no account for their cash box,
            ' not forms with no account at all.
            dt = VerificaCuentasContables.VerificaFormaDeCobroCaja(Principal.EmpCodigo, condiciones.Replace("FECHA", "CO.FECHACOBRO"))
            If dt.Rows.Count > 0 Then
                frm.Text = "Formas de Cobro" : frm.lblAtencion.Text = "Estas Formas de Cobro no poseen una cuenta contable asignada A SU CAJA, y sus recibos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Formas de Cobro" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                ' Any result but Cancel goes on to MakeTable and the cash-entry query.
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
            ' Recibos sin ingreso en Caja
            MakeTable()
            ' Receipts with no cash entry are listed here. Per the message, they are left out of
            ' the run if the user continues.
            dt = VerificaCuentasContables.VerificaIngresoCaja(Principal.EmpCodigo, condiciones.Replace("FECHA", "CO.FECHACOBRO"))
            If dt.Rows.Count > 0 Then
                ' The title, not the caption, identifies this dialog, because the caption matches
                ' the previous payment-form dialog.
                frm.Text = "Recibos sin ingreso en Caja" : frm.lblAtencion.Text = "Estos Recibos no poseen un ingreso en CAJA y no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Formas de Cobro" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
        End If

        ' Integracion de Devoluciones
        If CheckBox7.Checked = True Then
            ' Cuentas de Comprobantes
            dt = VerificaCuentasContables.VerificaComprobantesDevoluciones(Principal.EmpCodigo, condiciones.Replace("FECHA", "D.FECHADEVOLUCION"))
            ' Sales returns run four checks on D.FECHADEVOLUCION with no MakeTable calls: voucher
            ' types, clients, then product merchandise and product cost accounts.
            If dt.Rows.Count > 0 Then
                frm.Text = "Tipos de Comprobantes" : frm.lblAtencion.Text = "Estos Tipos de Comprobantes no poseen una cuenta contable asignada, y sus movimientos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Tipos de Comprobantes" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                ' Any result but Cancel leads straight to the client check, with no MakeTable call
                ' in between.
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If

            ' Cuentas de Clientes
            dt = VerificaCuentasContables.VerificaClientesDevoluciones(Principal.EmpCodigo, condiciones.Replace("FECHA", "D.FECHADEVOLUCION"))
            ' Client accounts for returns come from VerificaClientesDevoluciones, a separate
            ' verifier from the sales and collection client checks.
            If dt.Rows.Count > 0 Then
                frm.Text = "Clientes" : frm.lblAtencion.Text = "Estos Clientes no poseen una cuenta contable asignada, y sus movimientos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Clientes" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If

            ' Cuentas de Productos
            dt = VerificaCuentasContables.VerificaCuentaMercaderiaProductosDevoluciones(Principal.EmpCodigo, condiciones.Replace("FECHA", "D.FECHADEVOLUCION"))
            If dt.Rows.Count > 0 Then
                frm.Text = "Productos" : frm.lblAtencion.Text = "Estos Productos no poseen una cuenta de mercaderia asignada, y sus movimientos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Productos" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If

            ' Returns check both the merchandise account (above) and the cost account of each
            ' product. Each gets its own dialog.
            dt = VerificaCuentasContables.VerificaCuentaCostoProductosDevoluciones(Principal.EmpCodigo, condiciones.Replace("FECHA", "D.FECHADEVOLUCION"))
            If dt.Rows.Count > 0 Then
                frm.Text = "Productos" : frm.lblAtencion.Text = "Estos Productos no poseen una cuenta de costo asignada, y sus movimientos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Productos" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                ' Passing this exit ends the return checks. The bank blocks follow, CheckBox9
                ' before CheckBox8.
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
        End If

        ' Integracion Bancaria
        ' Integracion de Creditos Bancarios
        If CheckBox9.Checked = True Then
            ' Cuentas Bancarias
            MakeTable()
            ' The bank-movement checks pass condiciones without replacing FECHA, so the verifier
            ' receives the filter exactly as ArmarCondicion built it.
            dt = VerificaCuentasContables.VerificaCuentaBancariaCreditos(Principal.EmpCodigo, condiciones)
            ' Bank credits run three checks, each after MakeTable: bank accounts, credit types,
            ' then linked cash boxes.
            If dt.Rows.Count > 0 Then
                ' The title, caption and warning here speak of bank accounts and their movements
                ' rather than invoices.
                frm.Text = "Cuenta Bancaria" : frm.lblAtencion.Text = "Estas Cuentas Bancarias no poseen una cuenta contable asignada, y sus movimientos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Cuenta Bancaria" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
            ' Tipos de Credito 
            MakeTable()
            ' Credit types with no account keep their movements out if the user continues. Any
            ' result but Cancel goes on to the cash-box check.
            dt = VerificaCuentasContables.VerificaTipoCredito(Principal.EmpCodigo, condiciones)
            If dt.Rows.Count > 0 Then
                frm.Text = "Tipo de Crédito" : frm.lblAtencion.Text = "Estos Tipos de Créditos no poseen una cuenta contable asignada, y sus movimientos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Tipo de Crédito" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
            ' Cajas 
            MakeTable()
            ' VerificaCajaAsociada runs only under the bank-credit box. The debit block below has
            ' no cash-box check.
            dt = VerificaCuentasContables.VerificaCajaAsociada(Principal.EmpCodigo, condiciones)
            If dt.Rows.Count > 0 Then
                frm.Text = "Cuenta Bancaria" : frm.lblAtencion.Text = "Estas Cajas no poseen una cuenta contable asignada, y sus movimientos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Caja" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                ' Cancel on this last credit check also skips the debit checks below, even when
                ' CheckBox8 is ticked, because credits are checked first.
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
        End If

        ' Integracion de Debitos Bancarios
        If CheckBox8.Checked = True Then
            ' Cuentas Bancarias
            MakeTable()
            ' Like the credit checks, the debit checks pass condiciones without any date-column
            ' replacement.
            dt = VerificaCuentasContables.VerificaCuentaBancariaDebitos(Principal.EmpCodigo, condiciones)
            ' Bank debits run two checks, each after MakeTable: bank accounts, then debit types.
            If dt.Rows.Count > 0 Then
                frm.Text = "Cuenta Bancaria" : frm.lblAtencion.Text = "Estas Cuentas Bancarias no poseen una cuenta contable asignada, y sus movimientos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Cuenta Bancaria" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If


            ' Tipos de Debitos 
            MakeTable()
            ' Debit types are the last bank check. After it, control moves to the payment block.
            dt = VerificaCuentasContables.VerificaTipoDebito(Principal.EmpCodigo, condiciones)
            If dt.Rows.Count > 0 Then
                frm.Text = "Tipo de Débito" : frm.lblAtencion.Text = "Estos Tipos de Débito no poseen una cuenta contable asignada, y sus movimientos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Tipo de Débito" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
        End If

        ' Integracion de Pagos
        If CheckBox10.Checked = True Then
            ' Payments run three checks, each after MakeTable: suppliers and payment forms on
            ' P.FECHAPAGO, then exchange-difference expense types on the filter without any
            ' replacement.
            MakeTable()
            ' Cuentas de Proveedores 
            dt = VerificaCuentasContables.VerificaProveedoresPagos(Principal.EmpCodigo, condiciones.Replace("FECHA", "P.FECHAPAGO"))
            If dt.Rows.Count > 0 Then
                frm.Text = "Proveedores" : frm.lblAtencion.Text = "Estos Proveedores no poseen una cuenta contable asignada, y sus recibos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Proveedores" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                ' Cancel on suppliers means neither the payment-form check nor the
                ' exchange-difference check runs, so the stricter exit below is never reached.
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If

            ' Cuentas de Forma de Pago 
            MakeTable()
            ' VerificaFormaPago is the payment-side form check. Purchases use
            ' VerificaFormaPagoCompras instead.
            dt = VerificaCuentasContables.VerificaFormaPago(Principal.EmpCodigo, condiciones.Replace("FECHA", "P.FECHAPAGO"))
            If dt.Rows.Count > 0 Then
                frm.Text = "Formas de Pago" : frm.lblAtencion.Text = "Estas Formas de Pago no poseen una cuenta contable asignada, y sus recibos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Formas de Pago" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                ' Continuing past this exit always reaches the exchange-difference query.
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If

            ' Unlike the two payment checks above, the exchange-difference query below receives
            ' condiciones as ArmarCondicion built it, with no FECHA replacement.
            MakeTable()
            ' Cuentas de Diferencia de Cambio
            dt = VerificaCuentasContables.VerificaGastosDiferenciaCambio(Principal.EmpCodigo, condiciones)
            ' Rows here mean some expense types have no account for receipts with an exchange
            ' difference. This is the one check whose dialog can end the method on a Yes.
            If dt.Rows.Count > 0 Then
                ' Only this dialog gets the question Este proceso no continuara. Every other block
                ' sets Desea continuar? again before showing, so the changed text never carries
                ' over. A result other than Cancel or Yes, such as No, still falls through to the
                ' next block.
                frm.Text = "Diferencias de Cambios" : frm.lblAtencion.Text = "Estos Tipos de gastos no poseen una cuenta contable asignada para los recibos con diferencia de cambio, ESTE PROCESO NO CONTINUARA..." : frm.lblMensaje.Text = "Este proceso no continuara" : frm.dgSaldo.CaptionText = "Diferencias de Cambios" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                ' Unlike every other check, this one exits on Yes as well as on Cancel, so a
                ' missing exchange-difference account always stops the run before
                ' ProcesarIntegracion. The dialog's message text is changed to say the process
                ' will not continue.
                If frm.DialogResult = DialogResult.Cancel Or frm.DialogResult = DialogResult.Yes Then frm.Dispose() : Exit Sub
            End If
        End If

        '----------------------------------------------
        ' Integracion de Devoluciones de Compra
        '----------------------------------------------
        If CheckBox11.Checked = True Then
            ' Cuentas de Comprobantes
            dt = VerificaCuentasContables.VerificaComprobantesDevolucionesCompras(Principal.EmpCodigo, condiciones.Replace("FECHA", "D.FECHADEVOLUCION"))
            ' Purchase returns run three checks on D.FECHADEVOLUCION with no MakeTable calls:
            ' voucher types, suppliers, then product merchandise accounts. This is the same date
            ' column used for sales returns.
            If dt.Rows.Count > 0 Then
                frm.Text = "Tipos de Comprobantes" : frm.lblAtencion.Text = "Estos Tipos de Comprobantes no poseen una cuenta contable asignada, y sus movimientos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Tipos de Comprobantes" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
            ' Cuentas de Proveedores
            dt = VerificaCuentasContables.VerificaProveedoresDevoluciones(Principal.EmpCodigo, condiciones.Replace("FECHA", "D.FECHADEVOLUCION"))
            ' VerificaProveedoresDevoluciones flags suppliers on purchase returns. Its dialog uses
            ' the plain caption Proveedores.
            If dt.Rows.Count > 0 Then
                frm.Text = "Proveedores" : frm.lblAtencion.Text = "Estos Proveedores no poseen una cuenta contable asignada, y sus movimientos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Proveedores" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
            ' Cuentas de Productos
            dt = VerificaCuentasContables.VerificaCuentaMercaderiaProductosDevolCompras(Principal.EmpCodigo, condiciones.Replace("FECHA", "D.FECHADEVOLUCION"))
            ' Purchase returns check only the merchandise account, not the cost account that sales
            ' returns also check.
            If dt.Rows.Count > 0 Then
                frm.Text = "Productos" : frm.lblAtencion.Text = "Estos Productos no poseen una cuenta de mercaderia asignada, y sus movimientos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Productos" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
        End If

        '-----------------------------------------------
        ' Integracion de CxP
        '-----------------------------------------------
        If CheckBox12.Checked = True Then
            ' Cuentas de Proveedor
            dt = VerificaCuentasContables.VerificaProveedoresCompras(Principal.EmpCodigo, condiciones.Replace("FECHA", "C.FECHACOMPRA"))
            ' Accounts payable repeat the supplier-purchase verifiers, VerificaProveedoresCompras
            ' then VerificaTipoGastoCompra, on C.FECHACOMPRA. Ticking CheckBox2 and CheckBox12
            ' together can show the same two lists twice, differing only in caption.
            If dt.Rows.Count > 0 Then
                frm.Text = "Proveedores" : frm.lblAtencion.Text = "Estos Proveedores no poseen una cuenta contable asignada, y sus facturas no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Proveedores" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
            ' Cuentas de Gastos
            dt = VerificaCuentasContables.VerificaTipoGastoCompra(Principal.EmpCodigo, condiciones.Replace("FECHA", "C.FECHACOMPRA"))
            If dt.Rows.Count > 0 Then
                frm.Text = "Tipos de Gastos" : frm.lblAtencion.Text = "Estos Tipos de Gastos no poseen una cuenta contable asignada, y sus facturas no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Tipos de Gastos" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                ' This is the last accounts-payable exit. The production-order checks follow.
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
        End If

        '******************************************************************
        '******************** MODULO DE PRODUCCION ************************
        '******************************************************************
        ' Cuentas de Productos en insumo para la OP
        If CheckBox14.Checked = True Then
            ' CheckBox14, CheckBox15 and CheckBox16 all run this same production-order query with
            ' the same filter. Each ticked box shows the same list again.
            dt = VerificaCuentasContables.VerificaCuentaMercaderiaProductosOrdenProduccion(Principal.EmpCodigo, condiciones.Replace("FECHA", "OP.FECHAOP"))
            ' The production-order query uses OP.FECHAOP as its date column. An empty result skips
            ' the dialog for this box.
            If dt.Rows.Count > 0 Then
                frm.Text = "Productos" : frm.lblAtencion.Text = "Estos Productos no poseen una Cuenta de Mercaderia asignada, y sus movimientos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Productos" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
        End If

        ' With CheckBox14, CheckBox15 and CheckBox16 all ticked, this identical Productos list can
        ' appear three times in a row, and Cancel on any of them stops the run.
        If CheckBox15.Checked = True Then
            dt = VerificaCuentasContables.VerificaCuentaMercaderiaProductosOrdenProduccion(Principal.EmpCodigo, condiciones.Replace("FECHA", "OP.FECHAOP"))
            If dt.Rows.Count > 0 Then
                frm.Text = "Productos" : frm.lblAtencion.Text = "Estos Productos no poseen una Cuenta de Mercaderia asignada, y sus movimientos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Productos" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
        End If

        If CheckBox16.Checked = True Then
            dt = VerificaCuentasContables.VerificaCuentaMercaderiaProductosOrdenProduccion(Principal.EmpCodigo, condiciones.Replace("FECHA", "OP.FECHAOP"))
            If dt.Rows.Count > 0 Then
                frm.Text = "Productos" : frm.lblAtencion.Text = "Estos Productos no poseen una Cuenta de Mercaderia asignada, y sus movimientos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Productos" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
        End If

        If CheckBox17.Checked = True Then
            ' The cooked-products query is a separate check from the production-order query used
            ' by the three boxes above.
            dt = VerificaCuentasContables.VerificaCuentaMercaderiaProductosOrdenProduccionCocinados(Principal.EmpCodigo, condiciones.Replace("FECHA", "OP.FECHAOP"))
            ' The title, warning and caption match the production-order dialogs, so the user sees
            ' no difference between this list and theirs.
            If dt.Rows.Count > 0 Then
                frm.Text = "Productos" : frm.lblAtencion.Text = "Estos Productos no poseen una Cuenta de Mercaderia asignada, y sus movimientos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Productos" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
        End If

        ' Integracion de Ajustes
        If CheckBox18.Checked = True Then
            ' Comprobantes de Ajustes
            MakeTable()
            ' Adjustments run four checks on AJ.FECHAAJUSTE, with one MakeTable call ahead of the
            ' first: voucher types, product merchandise accounts, product cost accounts, then
            ' adjustment concepts.
            dt = VerificaCuentasContables.VerificaComprobantesAjustes(Principal.EmpCodigo, condiciones.Replace("FECHA", "AJ.FECHAAJUSTE"))
            If dt.Rows.Count > 0 Then
                frm.Text = "Tipos de Comprobantes" : frm.lblAtencion.Text = "Estos Tipos de Comprobantes no poseen una cuenta contable asignada, y sus movimientos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Tipos de Comprobantes" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                ' Cancel on voucher types skips all three product and concept checks below.
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If

            ' Cuentas de Productos
            dt = VerificaCuentasContables.VerificaCuentaMercaderiaProductosAjustes(Principal.EmpCodigo, condiciones.Replace("FECHA", "AJ.FECHAAJUSTE"))
            ' The two product checks in this block use captions that name the missing account, so
            ' the merchandise list can be told from the cost list even though the titles match.
            If dt.Rows.Count > 0 Then
                frm.Text = "Productos" : frm.lblAtencion.Text = "Estos Productos no poseen una Cuenta de Mercaderia asignada, y sus movimientos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Productos sin Cuenta Mercaderia" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If

            ' Cuentas de Productos
            dt = VerificaCuentasContables.VerificaCuentaCOSTOProductosAjustes(Principal.EmpCodigo, condiciones.Replace("FECHA", "AJ.FECHAAJUSTE"))
            If dt.Rows.Count > 0 Then
                frm.Text = "Productos" : frm.lblAtencion.Text = "Estos Productos no poseen una Cuenta de Costo asignada, y sus movimientos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Productos sin Cuenta Costo" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If

            ' Conceptos 
            dt = VerificaCuentasContables.VerificaCuentaConceptodeAjustes(Principal.EmpCodigo, condiciones.Replace("FECHA", "AJ.FECHAAJUSTE"))
            ' Adjustment concepts are checked last. Cancel here stops the run like any earlier
            ' adjustment check.
            If dt.Rows.Count > 0 Then
                frm.Text = "Concepto de Ajuste" : frm.lblAtencion.Text = "Estos Conceptos de Ajustes no poseen una Cuenta Contable asignada, y sus movimientos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Concepto de Ajuste sin Cta Contable" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
        End If

        '******************************************************************
        '******************** MODULO DE PRODUCCION ************************
        '******************************************************************
        ' Cuentas de Productos en insumo para la produccion por MATADERO
        If CheckBox19.Checked = True Then
            ' Slaughterhouse production checks products on M.FECHAPRODUCCION, the same date column
            ' used for rendering and purchased-chick production.
            dt = VerificaCuentasContables.VerificaCuentaMercaderiaProductosProduccionMatadero(Principal.EmpCodigo, condiciones.Replace("FECHA", "M.FECHAPRODUCCION"))
            If dt.Rows.Count > 0 Then
                frm.Text = "Productos" : frm.lblAtencion.Text = "Estos Productos no poseen una Cuenta de Mercaderia asignada, y sus movimientos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Productos" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
        End If

        ' Cuentas de Productos en insumo para la produccion de GRASERIA
        If CheckBox20.Checked = True Then
            ' Rendering production has its own verifier,
            ' VerificaCuentaMercaderiaProductosProduccionGraseria, but the same warning and
            ' caption as the slaughterhouse check.
            dt = VerificaCuentasContables.VerificaCuentaMercaderiaProductosProduccionGraseria(Principal.EmpCodigo, condiciones.Replace("FECHA", "M.FECHAPRODUCCION"))
            If dt.Rows.Count > 0 Then
                frm.Text = "Productos" : frm.lblAtencion.Text = "Estos Productos no poseen una Cuenta de Mercaderia asignada, y sus movimientos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Productos" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
        End If

        '******************************************************************
        '******************** MODULO DE TRANSFERENCIAS ************************
        '******************************************************************
        ' Cuentas de Productos en insumo en las SALIDAS
        ' Integracion de Salidas
        If CheckBox21.Checked = True Then
            ' Transfer outputs check products on TR.FECHATRANSFERENCIA. This is the only check for
            ' CheckBox21.
            dt = VerificaCuentasContables.VerificaCuentaMercaderiaProductosTrasferencias(Principal.EmpCodigo, condiciones.Replace("FECHA", "TR.FECHATRANSFERENCIA"))
            If dt.Rows.Count > 0 Then
                ' This is the only check that also hands the table to frm.dtSaldo, which is set
                ' before MakeStyleSaldo runs.
                frm.Text = "Productos" : frm.lblAtencion.Text = "Estos Productos no poseen una Cuenta de Mercaderia asignada, y sus movimientos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Productos en Transferencias" : frm.dtSaldo = dt : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                ' Cancel here also stops before both purchased-chick checks.
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
        End If

        ' Cuentas de Productos en produccion de Pollitos Comprados
        If CheckBox22.Checked = True Then
            ' Purchased-chick production is checked twice. This first query flags products with no
            ' merchandise account.
            dt = VerificaCuentasContables.VerificaCuentaMercaderiaProductosProduccionPollitos(Principal.EmpCodigo, condiciones.Replace("FECHA", "M.FECHAPRODUCCION"))
            If dt.Rows.Count > 0 Then
                frm.Text = "Productos" : frm.lblAtencion.Text = "Estos Productos no poseen una Cuenta de Mercaderia asignada, y sus movimientos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Productos" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                ' Any result but Cancel leads to the second purchased-chick query on the same
                ' filter.
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If

            ' This second query flags products with no extraordinary account, per its message, on
            ' the same production date filter.
            dt = VerificaCuentasContables.VerificaCuentaMercaderiaProductosProduccionPollitosMateriaPrima(Principal.EmpCodigo, condiciones.Replace("FECHA", "M.FECHAPRODUCCION"))
            If dt.Rows.Count > 0 Then
                frm.Text = "Productos" : frm.lblAtencion.Text = "Estos Productos no poseen una Cuenta de Extraordinaria asignada, y sus movimientos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Productos" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
        End If

        '-------------------------------------------------------
        ' INTEGRACIION DE LAS APLICACIONES DE CREDITO
        '-------------------------------------------------------
        ' Integracion de Pagos
        If CheckBox23.Checked = True Then
            ' Credit applications on the payment side make one MakeTable call and run one check.
            ' It reuses VerificaProveedoresPagos from the payment block but replaces FECHA with
            ' AP.FECHAAPLICACION instead of P.FECHAPAGO, so the same verifier filters on a
            ' different date column.
            MakeTable()
            ' Cuentas de Proveedores 
            dt = VerificaCuentasContables.VerificaProveedoresPagos(Principal.EmpCodigo, condiciones.Replace("FECHA", "AP.FECHAAPLICACION"))
            If dt.Rows.Count > 0 Then
                frm.Text = "Proveedores" : frm.lblAtencion.Text = "Estos Proveedores no poseen una cuenta contable asignada, y sus recibos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Proveedores" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
        End If

        ' Integracion de Cobranzas
        If CheckBox24.Checked = True Then
            ' Cuentas de Clientes
            dt = VerificaCuentasContables.VerificaClientesCobranza(Principal.EmpCodigo, condiciones.Replace("FECHA", "AP.FECHAAPLICACION"))
            ' Client accounts for applications reuse VerificaClientesCobranza from the collection
            ' block, filtered on AP.FECHAAPLICACION rather than CO.FECHACOBRO. No MakeTable call
            ' runs in this block.
            If dt.Rows.Count > 0 Then
                frm.Text = "Clientes" : frm.lblAtencion.Text = "Estos Clientes no poseen una cuenta contable asignada, y sus recibos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Clientes" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                ' Cancel on clients skips the payment-form check for applications.
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If

            ' This uses VerificaFormaDeCobro, not the per-cash-box VerificaFormaDeCobroCaja that
            ' the collection checks use.
            dt = VerificaCuentasContables.VerificaFormaDeCobro(Principal.EmpCodigo, condiciones.Replace("FECHA", "AP.FECHAAPLICACION"))
            If dt.Rows.Count > 0 Then
                frm.Text = "Formas de Cobro" : frm.lblAtencion.Text = "Estas Formas de Cobro no poseen una cuenta contable asignada, y sus recibos no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Formas de Cobro" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                ' Past this exit, only the cash-box transfer block remains.
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
        End If

        '------------------------------------------------------------------
        ' INTEGRACION DE LAS TRANSFERENCIAS DE CAJAS
        '-----------------------------------------------------------------
        If CheckBox25.Checked = True Then
            ' Cuentas de Cajas 
            dt = VerificaCuentasContables.VerificaTransferenciaCajaEgreso(Principal.EmpCodigo, condiciones)
            ' Cash-box transfer checks also receive condiciones without replacing FECHA.
            If dt.Rows.Count > 0 Then
                ' Cash-box transfers run two checks on the filter without any replacement:
                ' outgoing cash boxes, then incoming ones. MakeTable is called only before the
                ' incoming check.
                frm.Text = "Caja Egreso" : frm.lblAtencion.Text = "Estas Cajas no poseen una cuenta contable asignada, y sus facturas no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Caja Egreso - Transferencia de Cajas" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                ' Cancel on outgoing cash boxes skips the incoming check, and with it
                ' ProcesarIntegracion.
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If

            ' Cuentas de Cajas 
            MakeTable()
            ' Incoming cash boxes are the last check in the method. Cancel here is the last exit
            ' that can abandon the run.
            dt = VerificaCuentasContables.VerificaTransferenciaCajaIngreso(Principal.EmpCodigo, condiciones)
            If dt.Rows.Count > 0 Then
                frm.Text = "Caja Ingreso" : frm.lblAtencion.Text = "Estas Cajas no poseen una cuenta contable asignada, y sus facturas no se incluiran en este proceso..." : frm.lblMensaje.Text = "Desea continuar?" : frm.dgSaldo.CaptionText = "Caja Ingreso - Transferencia de Cajas" : frm.MakeStyleSaldo() : frm.dgSaldo.DataSource = dt
                frm.ShowDialog() : dt.Rows.Clear()
                If frm.DialogResult = DialogResult.Cancel Then frm.Dispose() : Exit Sub
            End If
        End If
        ' Reached only when no dialog was cancelled and the exchange-difference check returned no
        ' rows.
        frm.Dispose()
        ' ProcesarIntegracion runs only after every ticked block has finished without an exit, and
        ' after the dialog has been disposed. Nothing in this method touches frm afterwards. With
        ' nothing ticked, it runs straight after ArmarCondicion.
        ProcesarIntegracion()
        ' Focus goes back to Fecha1 once ProcesarIntegracion returns.
        Fecha1.Focus()
    End Sub

#End Region


End Class
End Namespace
