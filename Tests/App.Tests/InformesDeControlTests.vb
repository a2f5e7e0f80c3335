Imports System.Windows.Forms
Imports Integracion_Contable
Imports IntegracionContable
Imports Xunit

''' <summary>
''' Las pantallas de informe de Control de Movimientos y de Control de Cuenta Contable, abiertas con
''' su opción del menú: se llenan los rangos, se aprieta Mostrar y se miran los datos que quedan en
''' el visor. Cada prueba carga sus filas con claves 98xx, la sucursal T98 y fechas de 2038 (de 2001
''' las altas de proveedores).
''' </summary>
Public Class InformesDeControlTests

    ''' <summary>La ventana principal con la sesión que deja el ingreso, y las sucursales T98 y T99 con lo que piden sus operaciones.</summary>
    Private Shared Function Menu() As MDIIntegracion
        ' Each Fila call takes a table, its comma-separated columns and the values in the same
        ' order; these 9801 codes (branch, currency, voucher type, client, supplier, concept,
        ' bank, account CTA98, debit and credit types) are the foreign keys every movement in
        ' Operacion points to, and T99 (9802) is the second branch.
        Sesion(9801, "T98", "Sucursal 98")
        Fila("SUCURSAL", "CODSUCURSAL,NUMSUCURSAL,DESSUCURSAL,CODEMPRESA", 9802, "T99", "Sucursal 99", 1)
        Fila("MONEDA", "CODMONEDA,NUMMONEDA,DESMONEDA,DECIMALES,CODEMPRESA", 9801, "M98", "Moneda 98", 0, 1)
        Fila("TIPOCOMPROBANTE", "CODCOMPROBANTE,NUMTIPOCOMPRO,DESCOMPROBANTE,CODEMPRESA", 9801, "F98", "Factura 98", 1)
        Fila("ZONA", "CODZONA,NUMZONA,DESZONA", 9801, "Z98", "Zona 98")
        Fila("CLIENTES", "CODCLIENTE,NUMCLIENTE,APELLIDO,NOMBRE,CODZONA,CODEMPRESA", 9801, "C98", "Cliente", "98", 9801, 1)
        Fila("PROVEEDOR", "CODPROVEEDOR,NUMPROVEEDOR,APELLIDO,NOMBRE,CODZONA,CODEMPRESA", 9801, "P98", "Proveedor", "98", 9801, 1)
        Fila("CONCEPTO", "CODCONCEPTO,NUMCONCEPTO,DESCONCEPTO", 9801, "98", "Concepto 98")
        Fila("BANCO", "CODBANCO,NUMBANCO,DESBANCO", 9801, "B98", "Banco 98")
        Fila("CUENTABANCARIA", "CODBANCO,NUMCUENTA,CODMONEDA,DESCRIPCION", 9801, "CTA98", 9801, "Cuenta 98")
        Fila("TIPODEBITO", "CODTIPODEBITO,NUMTIPODEBITO,DESTIPODEBITO,CODEMPRESA", 9801, "D98", "Cheque 98", 1)
        Fila("TIPOCREDITO", "CODTIPOCREDITO,NUMTIPOCREDITO,DESTIPOCREDITO,CODEMPRESA", 9801, "K98", "Depósito 98", 1)
        ' The MDI window is reused while it is still open and is created and shown again only when
        ' it is missing or disposed, so several tests share the same Integracion.
        If Integracion Is Nothing OrElse Integracion.IsDisposed Then
            Integracion = New MDIIntegracion
            Integracion.Show()
        End If
        Return Integracion
    End Function

    ''' <summary>
    ''' Carga la operación que muestra el informe de la pantalla, en la sucursal T98 y sin asiento, y
    ''' devuelve la opción del menú que abre esa pantalla.
    ''' </summary>
    Private Shared Function Operacion(ByVal principal As MDIIntegracion, ByVal pantalla As String, ByVal codigo As Integer, ByVal fecha As Date) As ToolStripMenuItem
        ' Each case inserts one row in the table its report reads, dated fecha, in branch 9801 and
        ' company 1, with codigo as both its code and its number; no MOVIASIENTOMOVI row is added,
        ' so the movement has no entry.
        Select Case pantalla
            Case "ComprasContabilidad"
                ' IMPORTACION 0 makes this a local purchase; the purchase test adds an imported
                ' one with 1.
                Fila("COMPRAS", "CODCOMPRA,NUMCOMPRA,CODSUCURSAL,CODCOMPROBANTE,CODPROVEEDOR,CODMONEDA,FECHACOMPRA,MODALIDADPAGO,TOTALEXENTA,TOTALGRAVADA,TOTALIVA,TOTALDESCUENTO,IMPORTACION,CODEMPRESA", _
                     codigo, codigo, 9801, 9801, 9801, 9801, fecha, 0, 0, 1000, 100, 0, 0, 1)
                Return principal.ComprasToolStripMenuItem2
            Case "ControlCostoVenta"
                Fila("VENTAS", "CODVENTA,NUMVENTA,CODSUCURSAL,CODCOMPROBANTE,CODCLIENTE,CODMONEDA,FECHAVENTA,MODALIDADPAGO,ESTADO,CODEMPRESA", codigo, codigo, 9801, 9801, 9801, 9801, fecha, 0, 0, 1)
                Return principal.CostosDeVentasToolStripMenuItem
            Case "ControlCobroClientes"
                Fila("COBRANZAS", "CODCOBRANZA,NUMCOMPROBANTE,CODSUCURSAL,CODCOMPROBANTE,CODCLIENTE,CODMONEDA,FECHACOBRO,IMPORTERECIBO,CODEMPRESA", codigo, codigo, 9801, 9801, 9801, 9801, fecha, 500, 1)
                Return principal.CobrosAClientesToolStripMenuItem1
            Case "ControlDevolucionVentas"
                Fila("DEVOLUCION", "CODDEVOLUCION,NUMDEVOLUCION,CODSUCURSAL,CODCOMPROBANTE,CODCLIENTE,CODMONEDA,FECHADEVOLUCION,TOTALDEVOLUCION,CODEMPRESA", codigo, codigo, 9801, 9801, 9801, 9801, fecha, 300, 1)
                Return principal.DevolucionesDeVentasToolStripMenuItem1
            Case "ControlBancoDeposito"
                Fila("CREDITOS", "CODCREDITO,CODBANCO,NUMCUENTA,CODTIPOCREDITO,NUMDEPOSITO,IMPORTE,EFECTIVO,FECHA,CODEMPRESA", codigo, 9801, "CTA98", 9801, codigo, 200, 50, fecha, 1)
                Return principal.DepósitosToolStripMenuItem1
            Case "ControlBancoCheques"
                ' Los cheques se controlan por su vencimiento, no por la fecha de emisión.
                Fila("DEBITOS", "CODDEBITO,CODBANCO,NUMCUENTA,CODTIPODEBITO,NUMBOLETA,NOMBREBENE,IMPORTE,FECHA,FECHAVENCIMIENTO,CODEMPRESA", codigo, 9801, "CTA98", 9801, codigo, "Beneficiario", 400, fecha.AddMonths(-2), fecha, 1)
                Return principal.ChequesToolStripMenuItem1
            Case "ControlPagoProveedores"
                Fila("PAGANZAS", "CODPAGANZAS,NUMCOMPROBANTE,CODSUCURSAL,CODCOMPROBANTE,CODPROVEEDOR,CODMONEDA,FECHAPAGO,IMPORTERECIBO,CODEMPRESA", codigo, codigo, 9801, 9801, 9801, 9801, fecha, 700, 1)
                Return principal.PagosAProveedoresToolStripMenuItem1
            Case "ControlDevolucionCompras"
                Fila("DEVOLUCIONCOMPRA", "CODDEVOLUCION,NUMDEVOLUCION,CODSUCURSAL,CODCOMPROBANTE,CODPROVEEDOR,CODMONEDA,FECHADEVOLUCION,TOTALDEVOLUCION,CODEMPRESA", codigo, codigo, 9801, 9801, 9801, 9801, fecha, 150, 1)
                Return principal.DevolucionesDeComprasToolStripMenuItem1
            Case "ControlOrdenProduccion"
                Fila("ORDENPRODUCCION", "CODORDENPRODUCCION,NUMEROOP,CODSUCURSAL,CODCOMPROBANTE,CODPROVEEDOR,CODMONEDA,FECHAOP,CODEMPRESA", codigo, codigo, 9801, 9801, 9801, 9801, fecha, 1)
                Return principal.OrdenDeProducciónToolStripMenuItem
            Case "ControlAjuste"
                Fila("AJUSTE", "CODAJUSTE,NUMAJUSTE,CODCOMPROBANTE,CODSUCURSAL,CODCONCEPTO,CODMONEDA,FECHAAJUSTE,TOTALCOSTOAJUSTE,CODEMPRESA", codigo, codigo, 9801, 9801, 9801, 9801, fecha, 250, 1)
                Return principal.AjustesToolStripMenuItem1
            Case "ControlTransferencia"
                ' The transfer goes from T98 (9801) to T99 (9802).
                Fila("TRANFERENCIA", "CODTRANSFERENCIA,NUMTRANSFERENCIA,CODCOMPROBANTE,CODSUCURSAL,SUCURSALDESTINO,CODMONEDA,FECHATRANSFERENCIA,CODEMPRESA", codigo, codigo, 9801, 9801, 9802, 9801, fecha, 1)
                Return principal.TransferenciasToolStripMenuItem1
            Case Else
                ' Any name not listed above, ControlProduccionMatadero in the theory, becomes a
                ' slaughterhouse production row.
                Fila("PRODUCCIONMATADERO", "CODPRODUCCION,NUMPRODUCCION,CODSUCURSAL,CODMONEDA,FECHAPRODUCCION,CODEMPRESA", codigo, codigo, 9801, 9801, fecha, 1)
                Return principal.ProducciónMataderoToolStripMenuItem
        End Select
    End Function

    <Theory>
    <InlineData("ComprasContabilidad")>
    <InlineData("ControlCostoVenta")>
    <InlineData("ControlCobroClientes")>
    <InlineData("ControlDevolucionVentas")>
    <InlineData("ControlBancoDeposito")>
    <InlineData("ControlBancoCheques")>
    <InlineData("ControlPagoProveedores")>
    <InlineData("ControlDevolucionCompras")>
    <InlineData("ControlOrdenProduccion")>
    <InlineData("ControlAjuste")>
    <InlineData("ControlTransferencia")>
    <InlineData("ControlProduccionMatadero")>
    Public Sub CadaControlDeMovimientosMuestraLasOperacionesDelRangoDeFechas(ByVal nombre As String)
        ' Movement 9801 is dated 10 March and 9802 is dated 10 April; the range 1 to 31 March must
        ' show only the first. The second Operacion call also returns the menu item that is passed
        ' to Abrir.
        Dim principal As MDIIntegracion = Menu()
        Operacion(principal, nombre, 9801, New Date(2038, 3, 10))
        Dim pantalla As ControlMovimiento = Abrir(Of ControlMovimiento)(Operacion(principal, nombre, 9802, New Date(2038, 4, 10)))
        ' All these menu items open the same ControlMovimiento class, and its Name tells which
        ' report it is.
        Assert.Equal(nombre, pantalla.Name)
        pantalla.Fecha1.Text = "01/03/2038" : pantalla.Fecha2.Text = "31/03/2038"

        ' Informe gives one string per detail row, with the chosen columns joined by "|": here the
        ' date in Campo3 and "No" in Campo12 for a movement without an entry.
        Assert.Equal({"10/03/2038|No"}, Informe(pantalla.cmdMostrar, "Campo3", "Campo12"))
        pantalla.Close()
    End Sub

    <Fact>
    Public Sub ControlDeAjustesFiltraPorSucursalYEstadoYRechazaFechasInvertidas()
        Dim principal As MDIIntegracion = Menu()
        ' En mayo: 9821 con asiento y 9822 sin él en T98, 9823 en T99; 9824 sin él en T98 el 30 de abril.
        Operacion(principal, "ControlAjuste", 9821, New Date(2038, 5, 10))
        Operacion(principal, "ControlAjuste", 9822, New Date(2038, 5, 11))
        Operacion(principal, "ControlAjuste", 9824, New Date(2038, 4, 30))
        ' Written directly because Operacion always uses branch 9801; 9823 is in T99 (9802), so
        ' the T98 to T98 branch range leaves it out.
        Fila("AJUSTE", "CODAJUSTE,NUMAJUSTE,CODCOMPROBANTE,CODSUCURSAL,CODCONCEPTO,CODMONEDA,FECHAAJUSTE,TOTALCOSTOAJUSTE,CODEMPRESA", 9823, 9823, 9801, 9802, 9801, 9801, New Date(2038, 5, 12), 250, 1)
        ' Linking 9821 to an entry turns its Campo12 into "Si".
        Fila("MOVIASIENTOMOVI", "CODAJUSTE,CODASIENTO", 9821, 9821)
        Dim pantalla As ControlAjuste = Abrir(Of ControlAjuste)(principal.AjustesToolStripMenuItem1)
        pantalla.TextBox3.Text = "T98" : pantalla.TextBox4.Text = "T98"
        pantalla.Fecha1.Text = "01/05/2038" : pantalla.Fecha2.Text = "31/05/2038"

        Assert.Equal({"9821|Si", "9822|No"}, Informe(pantalla.cmdMostrar, "Campo5", "Campo12"))
        ' With the screen's first selection both mays adjustments show; index 1 keeps only those
        ' with an entry and index 2 only those without.
        pantalla.FlatComboBox1.SelectedIndex = 1
        Assert.Equal({"9821|Si"}, Informe(pantalla.cmdMostrar, "Campo5", "Campo12"))
        pantalla.FlatComboBox1.SelectedIndex = 2
        Assert.Equal({"9822|No"}, Informe(pantalla.cmdMostrar, "Campo5", "Campo12"))
        ' Ordenados por la fecha y no por su texto: el 30/04 antes que el 11/05.
        pantalla.Fecha1.Text = "20/04/2038"
        ' Here the shared viewer Ver is read directly: the DataTable behind the grid in its
        ' Detalle tab, taken before the viewer is closed.
        pantalla.cmdMostrar.PerformClick()
        Dim detalle As DataTable = Ver.MyCrystalReportViewer1.Controls.OfType(Of TabControl).Single.TabPages("Detalle").Controls.OfType(Of DataGridView).Single.DataSource
        Ver.Close()
        Assert.Equal({"9824", "9822"}, detalle.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Campo5")).Trim).ToArray)

        ' Ver is cleared first, so a null afterwards proves no viewer opened for the inverted
        ' dates, and the popup carries the reason.
        pantalla.Fecha1.Text = "31/05/2038" : pantalla.Fecha2.Text = "01/05/2038"
        Ver = Nothing
        pantalla.cmdMostrar.PerformClick()
        Assert.Null(Ver)
        Assert.Equal("La fecha hasta debe ser mayor a la fecha desde", pantalla.WinPopup1.WinPopupMensaje)
        pantalla.Close()
    End Sub

    <Fact>
    Public Sub ControlDeLiquidacionNoIntegradaDejaFueraLosCierresIntegradosPorUnaSolaColumna()
        Menu()
        ' En junio: 9831 integrado por la liquidación (CODCIERRESUELDOLIQ) y 9832 sin asiento.
        Fila("TIPOMOVIMIENTOSUELDO", "CODTIPOMOV,NUMTIPOMOV,DESTIPOMOV,SUMARESTA,CODEMPRESA", 9831, "S98", "Sueldo 98", 1, 1)
        ' Both closings share the type, branch, amount, TIPOCIERRE 3 and June range; only 9831 is
        ' linked to an entry, and only through CODCIERRESUELDOLIQ.
        For Each cierre As Integer In {9831, 9832}
            Fila("PROCESOCIERRE", "CODCIERRE,CODTIPOMOV,SUMARESTA,IMPORTEMOV,CODSUCURSAL,CODEMPRESA,TIPOCIERRE,FECHADESDE,FECHAHASTA", _
                 cierre, 9831, 1, 1000, 9801, 1, 3, New Date(2038, 6, 1), New Date(2038, 6, 30))
        Next
        Fila("MOVIASIENTOMOVI", "CODCIERRESUELDOLIQ,CODASIENTO", 9831, 9831)
        ' No menu opens this screen, so it is created directly and its viewer is found as the last
        ' open VerInformes.
        Dim pantalla As New ControlLiquidacion
        pantalla.Show()
        pantalla.TextBox3.Text = "T98" : pantalla.TextBox4.Text = "T98"
        pantalla.Fecha1.Text = "01/06/2038" : pantalla.Fecha2.Text = "30/06/2038"
        ' Index 2 asks for closings not integrated, so 9831 must be left out even though its entry
        ' link uses that one column.
        pantalla.FlatComboBox1.SelectedIndex = 2
        pantalla.cmdMostrar.PerformClick()

        Dim visor As VerInformes = Application.OpenForms.OfType(Of VerInformes).Last
        Dim detalle As DataTable = visor.MyCrystalReportViewer1.Controls.OfType(Of TabControl).Single.TabPages("Detalle").Controls.OfType(Of DataGridView).Single.DataSource
        visor.Close()
        pantalla.Close()
        ' Numero1 carries the closing code of each detail row.
        Assert.Equal({"9832"}, detalle.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Numero1"))).ToArray)
    End Sub

    <Fact>
    Public Sub ComprasLocalesEImportadasMuestranSoloLasSuyasEnSuInforme()
        Dim principal As MDIIntegracion = Menu()
        ' En mayo: 9821 local y 9822 importada.
        Operacion(principal, "ComprasContabilidad", 9821, New Date(2038, 5, 10))
        ' 9822 has IMPORTACION 1; FlatComboBox2 index 1 must show only the local purchase with
        ' infComprasContabilidadLocales, and index 2 only the imported one with
        ' infComprasContabilidadImportadas, both checked through the shared reporte.
        Fila("COMPRAS", "CODCOMPRA,NUMCOMPRA,CODSUCURSAL,CODCOMPROBANTE,CODPROVEEDOR,CODMONEDA,FECHACOMPRA,MODALIDADPAGO,TOTALEXENTA,TOTALGRAVADA,TOTALIVA,TOTALDESCUENTO,IMPORTACION,CODEMPRESA", _
             9822, 9822, 9801, 9801, 9801, 9801, New Date(2038, 5, 11), 1, 0, 5000, 500, 0, 1, 1)
        Dim pantalla As ComprasContabilidad = Abrir(Of ComprasContabilidad)(principal.ComprasToolStripMenuItem2)
        pantalla.Fecha1.Text = "01/05/2038" : pantalla.Fecha2.Text = "31/05/2038"

        pantalla.FlatComboBox2.SelectedIndex = 1
        Assert.Equal({"9821"}, Informe(pantalla.cmdMostrar, "Campo6"))
        Assert.IsType(Of Reportes.infComprasContabilidadLocales)(reporte)
        pantalla.FlatComboBox2.SelectedIndex = 2
        Assert.Equal({"9822"}, Informe(pantalla.cmdMostrar, "Campo6"))
        Assert.IsType(Of Reportes.infComprasContabilidadImportadas)(reporte)
        pantalla.Close()
    End Sub

    ''' <summary>El control de carga de débitos, que ningún menú abre, filtrado por su estado.</summary>
    <Fact>
    Public Sub ControlDeCargaDeDebitosMuestraLosDebitadosOLosNoDebitados()
        Menu()
        ' En junio: 9831 debitado y 9832 no.
        For Each debito As Object() In {New Object() {9831, 1}, New Object() {9832, 0}}
            Fila("DEBITOS", "CODDEBITO,CODBANCO,NUMCUENTA,CODTIPODEBITO,NUMBOLETA,IMPORTE,COTIZACION1,FECHA,FECHAVENCIMIENTO,DEBITADO,CODEMPRESA", _
                 debito(0), 9801, "CTA98", 9801, debito(0), 400, 1, New Date(2038, 6, 10), New Date(2038, 6, 10), debito(1), 1)
        Next
        Dim pantalla As New RangoControlCargaDebitos
        pantalla.Show()
        pantalla.Fecha1.Text = "01/06/2038" : pantalla.Fecha2.Text = "30/06/2038"

        ' The status is chosen by the item's text rather than by its index.
        pantalla.FlatComboBox1.SelectedItem = "DEBITADO"
        Assert.Equal({"9831"}, Informe(pantalla.cmdMostrar, "Campo6"))
        pantalla.FlatComboBox1.SelectedItem = "NO DEBITADO"
        Assert.Equal({"9832"}, Informe(pantalla.cmdMostrar, "Campo6"))
        pantalla.Close()
    End Sub

    ''' <summary>Las cuentas contables de asociaciones, que ningún menú abre: Limpiar vuelve a las que no tienen cuenta.</summary>
    <Fact>
    Public Sub CuentasDeAsociacionesMuestranLasSinCuentaDespuesDeLimpiar()
        Menu()
        ' A9841 has no CTACLIENTE and A9842 has all six account columns set to 9801.
        Fila("ASOCIACION", "CODASOCIACION,NUMASOCIACION,DESCRIPCION,CODEMPRESA,ELIMINADO,CTACLIENTE", 9841, "A9841", "Sin cuenta", 1, 0, Nothing)
        Fila("ASOCIACION", "CODASOCIACION,NUMASOCIACION,DESCRIPCION,CODEMPRESA,ELIMINADO,CTACLIENTE,CTAINTERESAVENCER,CTABONIFIPAGADA,CTAINTDOCADEVENGAR,CTAINTERESCOBRADO,CTADEUDORESVARIOS", _
             9842, "A9842", "Con cuenta", 1, 0, 9801, 9801, 9801, 9801, 9801, 9801)
        Dim pantalla As New RangoCtaContableAsociacion
        pantalla.Show()
        ' FlatCheckBox2 is checked before Limpiar, so the range A9841 to A9842 must show only
        ' A9841 after clearing.
        pantalla.FlatCheckBox2.Checked = True
        pantalla.cmdLimpiar.PerformClick()
        pantalla.TextBox1.Text = "A9841" : pantalla.TextBox2.Text = "A9842"

        Assert.Equal({"A9841"}, Informe(pantalla.cmdMostrar, "Campo1"))
        pantalla.Close()
    End Sub

    ''' <summary>Tres filas de la tabla de la pantalla, T98A con cuenta, T98B sin cuenta y T98C fuera del rango, dadas de alta el 10/01/2001.</summary>
    Private Shared Function Cuentas(ByVal principal As MDIIntegracion, ByVal pantalla As String) As ToolStripMenuItem
        ' Account 1.98 (code 9801) and expense type 9801 are shared by the three rows; T98B gets
        ' Nothing as its account.
        Fila("PLANCUENTAS", "CODPLANCUENTA,NUMPLANCUENTA,DESPLANCUENTA,CODEMPRESA", 9801, "1.98", "Cuenta 98", 1)
        Fila("TIPOGASTO", "CODTIPOGASTO", 9801)
        ' T98C is outside the T98A to T98B range used by the theory but inside the T98A to T98C
        ' range of the supplier test.
        For Each datos As Object() In {New Object() {9811, "T98A", 9801}, New Object() {9812, "T98B", Nothing}, New Object() {9813, "T98C", 9801}}
            Select Case pantalla
                Case "RangoProveedoresConCta"
                    ' FECGRA 10/01/2001 is the date the supplier screen's date range checks.
                    Fila("PROVEEDOR", "CODPROVEEDOR,NUMPROVEEDOR,APELLIDO,NOMBRE,CODZONA,CODPLANCUENTA,FECGRA,CODEMPRESA", datos(0), datos(1), "Proveedor", datos(1), 9801, datos(2), New Date(2001, 1, 10), 1)
                Case "RangoComproConCta"
                    Fila("TIPOCOMPROBANTE", "CODCOMPROBANTE,NUMTIPOCOMPRO,DESCOMPROBANTE,CODPLANCUENTA,CODEMPRESA", datos(0), datos(1), "Comprobante", datos(2), 1)
                Case Else
                    Fila("TIPOGASTODET", "CODTIPOGASTODET,NUMTIPOGASTODET,DESTIPOGASTODET,CODTIPOGASTO,CODPLANCUENTA,CODEMPRESA", datos(0), datos(1), "Gasto", 9801, datos(2), 1)
            End Select
        Next
        Select Case pantalla
            Case "RangoProveedoresConCta"
                Return principal.ProveedoresToolStripMenuItem1
            Case "RangoComproConCta"
                Return principal.TipoDeComprobanteToolStripMenuItem
            Case Else
                Return principal.TipoDeGastoToolStripMenuItem
        End Select
    End Function

    <Theory>
    <InlineData("RangoProveedoresConCta")>
    <InlineData("RangoComproConCta")>
    <InlineData("RangoGastoConCta")>
    Public Sub CadaCuentaContableMuestraLosDelRangoConSuCuenta(ByVal nombre As String)
        Dim principal As MDIIntegracion = Menu()
        ' All three menu items open a RangoConCta, and its Name tells which table it reports.
        Dim pantalla As RangoConCta = Abrir(Of RangoConCta)(Cuentas(principal, nombre))
        Assert.Equal(nombre, pantalla.Name)
        pantalla.TextBox1.Text = "T98A" : pantalla.TextBox2.Text = "T98B"

        ' El número en Campo1; la cuenta en Campo4 (Campo3 en comprobantes y gastos).
        Dim columna As String = IIf(nombre = "RangoProveedoresConCta", "Campo4", "Campo3")
        ' T98B shows an empty account, and T98C is left out by the range.
        Assert.Equal({"T98A|1.98", "T98B|"}, Informe(pantalla.cmdMostrar, "Campo1", columna))
        pantalla.Close()
    End Sub

    <Fact>
    Public Sub ProveedoresConOSinCuentaPorZonaYFechaYRechazaUnRangoInvertido()
        Dim principal As MDIIntegracion = Menu()
        Dim pantalla As RangoProveedoresConCta = Abrir(Of RangoProveedoresConCta)(Cuentas(principal, "RangoProveedoresConCta"))
        pantalla.TextBox1.Text = "T98A" : pantalla.TextBox2.Text = "T98C"
        pantalla.TextBox3.Text = "Z98" : pantalla.TextBox4.Text = "Z98"
        pantalla.Fecha1.Text = "01/01/2001" : pantalla.Fecha2.Text = "31/01/2001"

        ' RadioButton1 asks for suppliers with an account (T98A and T98C) and RadioButton2 for
        ' those without (T98B).
        pantalla.RadioButton1.Checked = True
        Assert.Equal({"T98A", "T98C"}, Informe(pantalla.cmdMostrar, "Campo1"))
        pantalla.RadioButton2.Checked = True
        Assert.Equal({"T98B"}, Informe(pantalla.cmdMostrar, "Campo1"))
        ' Moving the start date to 11/01 excludes rows registered on 10/01, so nothing remains.
        pantalla.Fecha1.Text = "11/01/2001"
        Assert.Empty(Informe(pantalla.cmdMostrar, "Campo1"))

        ' A code range given backwards must not open the viewer; Ver is cleared first so its null
        ' proves it.
        pantalla.TextBox1.Text = "T98C" : pantalla.TextBox2.Text = "T98A"
        Ver = Nothing
        pantalla.cmdMostrar.PerformClick()
        Assert.Null(Ver)
        Assert.Equal("El Hasta no puede ser menor al desde. Favor Verifique....", pantalla.WinPopup1.WinPopupMensaje)
        pantalla.Close()
    End Sub

End Class
