Imports System.Windows.Forms
Imports Integracion_Contable
Imports Xunit

''' <summary>
''' Pantallas de integración y de reversión de los menús Movimientos y Procesos. Cada prueba carga
''' sus operaciones con claves 93xx y fechas propias, abre la pantalla como el menú, la llena,
''' aprieta el botón contestando los diálogos y mira lo escrito o quitado en la base.
''' </summary>
Public Class IntegracionYReversionTests

    ''' <summary>
    ''' Contar turns the single value of a counting or summing query into an Integer for the numeric
    ''' assertions.
    ''' </summary>
    Private Shared Function Contar(ByVal sql As String, ByVal ParamArray valores() As Object) As Integer
        Return CInt(Valor(sql, valores))
    End Function

    ''' <summary>The entries written for a document: "count debe haber".</summary>
    Private Shared Function Asientos(ByVal columna As String, ByVal codigo As Long) As String
        ' ISNULL together with the LEFT JOIN makes a document with no entry read "0 0 0", while
        ' one entry of 700 on each side reads "1 700 700"; the sums are cast to INT. The column
        ' name is joined into the SQL text and the code is passed as @0.
        Return CStr(Valor("SELECT CAST(COUNT(DISTINCT M.CODASIENTO) AS VARCHAR(10)) + ' ' + CAST(CAST(ISNULL(SUM(D.IMPORTEDEBE), 0) AS INT) AS VARCHAR(20)) + ' ' + CAST(CAST(ISNULL(SUM(D.IMPORTEHABER), 0) AS INT) AS VARCHAR(20)) " & _
            "FROM MOVIASIENTOMOVI M LEFT JOIN MOVIASIENTODET D ON D.CODASIENTO = M.CODASIENTO WHERE M." & columna & " = @0", codigo))
    End Function

    ''' <summary>Forgets what an earlier run integrated for these documents.</summary>
    Private Shared Sub Desintegrar(ByVal columna As String, ByVal ParamArray codigos() As Object)
        ' Deleting the MOVIASIENTOMOVI links for each code first makes Asientos count only what
        ' the current run writes.
        For Each codigo As Object In codigos
            Ejecutar("DELETE FROM MOVIASIENTOMOVI WHERE " & columna & " = @0", codigo)
        Next
    End Sub

    Private Shared ReadOnly Property Moneda() As Object
        Get
            ' The currency of company 1 whose number is Principal.MONEDA1; every document these
            ' tests insert uses it.
            Return Valor("SELECT MAX(CODMONEDA) FROM MONEDA WHERE NUMMONEDA = @0 AND CODEMPRESA = 1", Principal.MONEDA1)
        End Get
    End Property

    ''' <summary>The session of the program, as the login and Configuraciones leave it, in branch T93 with what its operations need.</summary>
    Private Shared Sub Sesion()
        ' The rows below give branch 9301 a cost center and create product, supplier and voucher
        ' type 9301 with account codes 9301 to 9305, which the test documents point at.
        Ventanas.Sesion(9301, "T93", "Sucursal 9")
        Fila("CENTROCOSTO", "CODCENTRO,NUMCENTRO,DESCENTRO,CODSUCURSAL,CODEMPRESA,PRIORIDAD", 9301, "C93", "Centro 9", 9301, 1, 0)
        Fila("PRODUCTOS", "CODPRODUCTO,DESPRODUCTO,CUENTAMERCADERIA,CUENTACOSTO,CUENTAVENTA,CODEMPRESA", 9301, "Producto 9", 9301, 9302, 9303, 1)
        Fila("PROVEEDOR", "CODPROVEEDOR,NUMPROVEEDOR,APELLIDO,NOMBRE,CODPLANCUENTA,CODPLANCTAANTICIPO,CODEMPRESA", 9301, "V93", "Proveedor", "Nueve", 9304, 9304, 1)
        Fila("TIPOCOMPROBANTE", "CODCOMPROBANTE,NUMTIPOCOMPRO,DESCOMPROBANTE,CODPLANCUENTA,COBROS,NCREDITO,CODEMPRESA", 9301, "F93", "Factura 9", 9305, 1, 0, 1)
    End Sub

    ''' <summary>
    ''' Opens the screen as the menu does, fills the date range (and the type), presses its button
    ''' answering every dialog with respuesta, and returns the titles of the dialogs shown and the
    ''' message the screen gave.
    ''' </summary>
    Private Shared Function Correr(ByVal pantalla As frmIntegracionContable, ByVal desde As Date, ByVal hasta As Date, Optional ByVal tipo As Integer = 1, Optional ByVal respuesta As DialogResult = DialogResult.Yes, Optional ByVal asiento As Object = Nothing) As String
        ' Dates are typed as dd/MM/yyyy text, and Fecha3 is filled only when an entry date is
        ' given, which only the reversal theory does. tipo counts from 1 and is applied only when
        ' ComboBox1 has items, so tipo 2 selects index 1.
        pantalla.Show()
        pantalla.Fecha1.Text = desde.ToString("dd/MM/yyyy")
        pantalla.Fecha2.Text = hasta.ToString("dd/MM/yyyy")
        pantalla.Fecha3.Text = If(asiento Is Nothing, "", CDate(asiento).ToString("dd/MM/yyyy"))
        If pantalla.ComboBox1.Items.Count > 0 Then pantalla.ComboBox1.SelectedIndex = tipo - 1
        ' The result is the dialog titles from Apretar followed by the popup message; with no
        ' dialog it is just the message, as the reversed-range cheque test expects.
        Correr = Apretar(pantalla.cmdIntegrar, respuesta) & pantalla.WinPopup1.WinPopupMensaje
        ' Each call closes its screen, so every run works on a new instance.
        pantalla.Close()
    End Function

    <Fact>
    Public Sub ComprasDeStockLocalesPasanAlLibroDeComprasSinLasImportaciones()
        Sesion()
        ' The two purchases have the same product and amount and differ only in IMPORTACION: 9301
        ' is local (0) and 9302 is an import (1).
        For Each compra As Object() In New Object()() {New Object() {9301, 0}, New Object() {9302, 1}}
            ' Removing earlier CONCOMPRAS rows makes the counts below depend on this run alone.
            Ejecutar("DELETE FROM CONCOMPRAS WHERE CODCOMPRA = @0", compra(0))
            Fila("COMPRAS", "CODCOMPRA,NUMCOMPRA,CODEMPRESA,CODSUCURSAL,CODPROVEEDOR,CODCOMPROBANTE,FECHACOMPRA,MODALIDADPAGO,CODMONEDA,COTIZACION1,COTIZACION2,IMPORTACION,TOTALIVA,BASEIMPONIBLE,TOTALCOMPRA", _
                compra(0), "C" & compra(0), 1, 9301, 9301, 9301, New Date(2039, 1, 10), 1, Moneda, 1, 1, compra(1), 0, 0, 1000)
            Fila("COMPRASDETALLE", "CODCOMPRA,CODPRODUCTO,COSTOBRUTO,[DESC],CANTIDADCOMPRA,IVA", compra(0), 9301, 1000, 0, 1, 0)
        Next
        ' These Principal flags select the locals mode, which gives the title asserted below and
        ' leaves the import purchase out.
        Principal.comprasLocales = 1 : Principal.comprasImportaciones = 0
        Dim pantalla As New frmIntegracionContableCompras

        Correr(pantalla, New Date(2039, 1, 1), New Date(2039, 1, 31))

        Assert.Equal("Integración de Compras - Stock Locales", pantalla.Text)
        Assert.Equal(1, Contar("SELECT COUNT(*) FROM CONCOMPRAS WHERE CODCOMPRA = 9301"))
        Assert.Equal(0, Contar("SELECT COUNT(*) FROM CONCOMPRAS WHERE CODCOMPRA = 9302"))
    End Sub

    <Fact>
    Public Sub LaVerificacionDeImportacionesNoMuestraLosProductosDeComprasLocales()
        Sesion()
        ' Product 9303 has no merchandise account, and it appears only in the local purchase 9305.
        Fila("PRODUCTOS", "CODPRODUCTO,DESPRODUCTO,CUENTAMERCADERIA,CODEMPRESA", 9303, "Sin cuenta 9", Nothing, 1)
        Fila("COMPRAS", "CODCOMPRA,NUMCOMPRA,CODEMPRESA,CODSUCURSAL,CODPROVEEDOR,CODCOMPROBANTE,FECHACOMPRA,MODALIDADPAGO,CODMONEDA,COTIZACION1,COTIZACION2,IMPORTACION,TOTALCOMPRA", _
            9305, "C9305", 1, 9301, 9301, 9301, New Date(2041, 1, 10), 1, Moneda, 1, 1, 0, 1000)
        Fila("COMPRASDETALLE", "CODCOMPRA,CODPRODUCTO,COSTOBRUTO,[DESC],CANTIDADCOMPRA,IVA", 9305, 9303, 1000, 0, 1, 0)

        Principal.comprasLocales = 0 : Principal.comprasImportaciones = 1
        ' In imports mode the local purchase is not checked, so no "Productos" dialog appears;
        ' each dialog that does appear is answered with Cancel.
        Assert.DoesNotContain("Productos;", Correr(New frmIntegracionContableCompras, New Date(2041, 1, 1), New Date(2041, 1, 31), respuesta:=DialogResult.Cancel))
        Principal.comprasLocales = 1 : Principal.comprasImportaciones = 0
        ' In locals mode the missing account is reported first, so the list of dialogs begins with
        ' "Productos;".
        Assert.StartsWith("Productos;", Correr(New frmIntegracionContableCompras, New Date(2041, 1, 1), New Date(2041, 1, 31), respuesta:=DialogResult.Cancel))
    End Sub

    <Fact>
    Public Sub ComprasDeProveedoresPasanAlLibroDeCompras()
        Sesion()
        Ejecutar("DELETE FROM CONCOMPRAS WHERE CODCOMPRA = 9303")
        ' Expense type 9301 carries account 9306 for the supplier purchase below, which has ESTADO
        ' 5 and only an exempt total of 500.
        Fila("TIPOGASTODET", "CODTIPOGASTODET,NUMTIPOGASTODET,DESTIPOGASTODET,CODPLANCUENTA,CODEMPRESA", 9301, "G93", "Gasto 9", 9306, 1)
        Fila("COMPRAS", "CODCOMPRA,NUMCOMPRA,CODEMPRESA,CODSUCURSAL,CODPROVEEDOR,CODCOMPROBANTE,FECHACOMPRA,ESTADO,CODTIPOGASTODET,CODMONEDA,COTIZACION1,COTIZACION2,TOTALEXENTA,TOTALGRAVADA,TOTALIVA", _
            9303, "C9303", 1, 9301, 9301, 9301, New Date(2039, 2, 10), 5, 9301, Moneda, 1, 1, 500, 0, 0)

        Correr(New frmIntegracionContableComprasProveedores, New Date(2039, 2, 1), New Date(2039, 2, 28))

        ' A single CONCOMPRAS row shows the purchase reached the purchase book.
        Assert.Equal(1, Contar("SELECT COUNT(*) FROM CONCOMPRAS WHERE CODCOMPRA = 9303"))
    End Sub

    <Fact>
    Public Sub CobrosAClientesSeAsientan()
        Sesion()
        Desintegrar("CODCOBRANZA", 9301)
        Fila("CLIENTES", "CODCLIENTE,NUMCLIENTE,APELLIDO,NOMBRE,CODPLANCUENTA,CODTIPOCLIENTE,CODEMPRESA", 9301, "K93", "Cliente", "Nueve", 9307, 9301, 1)
        Fila("TIPOFORMACOBRO", "CODFORCOBRO,NUMFORCOBRO,DESFORCOBRO,CODPLANCUENTA,CODEMPRESA", 9301, "E93", "Efectivo 9", 9308, 1)
        Fila("COBRANZAS", "CODCOBRANZA,CODCLIENTE,CODFORCOBRO,CODSUCURSAL,CODCOMPROBANTE,NUMCOMPROBANTE,IMPORTECOBRO,IMPORTERECIBO,COTIZACION1,COTIZACION1MR,FECHACOBRO,CODEMPRESA", _
            9301, 9301, 9301, 9301, 9301, "R9301", 700, 700, 1, 1, New Date(2039, 3, 10), 1)

        Correr(New frmIntegracionCobranzas, New Date(2039, 3, 1), New Date(2039, 3, 31))

        ' The receipt of 700 gives one entry with 700 on each side.
        Assert.Equal("1 700 700", Asientos("CODCOBRANZA", 9301))
    End Sub

    <Fact>
    Public Sub DevolucionesDeVentasSeAsientanPorMovimiento()
        Sesion()
        Desintegrar("CODDEVOLUCION", 9301)
        ' Client type 9301 is created for the client inserted next.
        Fila("TIPOCLIENTE", "CODTIPOCLIENTE,NUMTIPOCLIENTE", 9301, "T93")
        Fila("CLIENTES", "CODCLIENTE,NUMCLIENTE,APELLIDO,NOMBRE,CODPLANCUENTA,CODTIPOCLIENTE,CODEMPRESA", 9301, "K93", "Cliente", "Nueve", 9307, 9301, 1)
        Fila("DEVOLUCION", "CODDEVOLUCION,NUMDEVOLUCION,CODEMPRESA,CODSUCURSAL,CODCLIENTE,CODCOMPROBANTE,ESTADO,CODMONEDA,COTIZACION1,COTIZACION2,FECHADEVOLUCION", _
            9301, "D9301", 1, 9301, 9301, 9301, 0, Moneda, 1, 1, New Date(2039, 4, 10))
        Fila("DEVOLUCIONDETALLE", "CODDEVOLUCION,CODPRODUCTO,PRECIOBRUTO,CANTIDADDEVUELTA,[DESC],IVA", 9301, 9301, 250, 2, 0, 0)

        Correr(New frmIntegracionContableDevolucion, New Date(2039, 4, 1), New Date(2039, 4, 30))

        ' Two units at 250 with no discount or VAT: 2 × 250 = 500 on each side of one entry.
        Assert.Equal("1 500 500", Asientos("CODDEVOLUCION", 9301))
    End Sub

    ' Banco B93 con su cuenta bancaria, tipos de crédito y débito y la caja K93 de la sucursal.
    Private Shared Sub Banco()
        ' Builds on the session with bank 9301, its account "C93", credit and debit types and the
        ' cash box "K93", holding accounts 9309 to 9312.
        Sesion()
        Fila("BANCO", "CODBANCO,NUMBANCO,DESBANCO", 9301, "B93", "Banco 9")
        Fila("CUENTABANCARIA", "CODBANCO,NUMCUENTA,DESCRIPCION,CODMONEDA,CODPLANCUENTA", 9301, "C93", "Cuenta 9", Moneda, 9309)
        Fila("TIPOCREDITO", "CODTIPOCREDITO,NUMTIPOCREDITO,DESTIPOCREDITO,CODPLANCUENTA,CODEMPRESA", 9301, "93", "Deposito 9", 9310, 1)
        Fila("TIPODEBITO", "CODTIPODEBITO,NUMTIPODEBITO,DESTIPODEBITO,CODPLANCUENTA,CODEMPRESA", 9301, "93", "Cheque 9", 9311, 1)
        Fila("CAJA", "NUMCAJA,NUMEROCAJA,CODSUCURSAL,CODPLANCUENTA", "K93", "93", 9301, 9312)
    End Sub

    Private Shared Sub Credito(ByVal codigo As Long, ByVal tipoCredito As Long, ByVal fecha As Date)
        Desintegrar("CODCREDITO", codigo)
        ' Every credit is 300 on bank 9301's account "C93" from cash box "K93", with its own code
        ' as deposit number; only the date and the credit type vary.
        Fila("CREDITOS", "CODCREDITO,CODBANCO,NUMCUENTA,CODTIPOCREDITO,NUMCAJA,CODEMPRESA,IMPORTE,EFECTIVO,COTIZACION1,COTIZACION2,FECHA,NUMDEPOSITO,DETALLE", _
            codigo, 9301, "C93", tipoCredito, "K93", 1, 300, 0, 1, 1, fecha, codigo, "Deposito")
    End Sub

    <Fact>
    Public Sub DepositosDiariosSeAsientanEnUnAsientoPorDia()
        Banco()
        Credito(9301, 9301, New Date(2039, 5, 10))
        Credito(9304, 9301, New Date(2039, 5, 10))

        ' tipo 2 selects the second entry of the screen's type combo, the daily mode this test
        ' checks.
        Correr(New frmIntegracionContableBancos, New Date(2039, 5, 1), New Date(2039, 5, 31), tipo:=2)

        ' Both 300 credits of the same day land in one entry, 2 × 300 = 600 per side, and both
        ' documents point at the same CODASIENTO.
        Assert.Equal("1 600 600", Asientos("CODCREDITO", 9301))
        Assert.Equal(Valor("SELECT CODASIENTO FROM MOVIASIENTOMOVI WHERE CODCREDITO = 9301"), Valor("SELECT CODASIENTO FROM MOVIASIENTOMOVI WHERE CODCREDITO = 9304"))
    End Sub

    <Fact>
    Public Sub UnaCuentaFaltanteDetieneLaIntegracionSiSeCancelaLaConfirmacion()
        Banco()
        ' Credit type 9302 has no account; on the same day, credit 9303 uses it and credit 9302
        ' uses the complete type 9301.
        Fila("TIPOCREDITO", "CODTIPOCREDITO,NUMTIPOCREDITO,DESTIPOCREDITO,CODPLANCUENTA,CODEMPRESA", 9302, "94", "Sin cuenta", Nothing, 1)
        Credito(9302, 9301, New Date(2039, 5, 20))
        Credito(9303, 9302, New Date(2039, 5, 20))

        Dim dialogos As String = Correr(New frmIntegracionContableBancos, New Date(2039, 5, 20), New Date(2039, 5, 20), respuesta:=DialogResult.Cancel)

        ' The missing account is reported in a dialog titled "Tipo de Crédito", and answering
        ' Cancel leaves even the complete credit 9302 without an entry.
        Assert.StartsWith("Tipo de Crédito;", dialogos)
        Assert.Equal("0 0 0", Asientos("CODCREDITO", 9302))
    End Sub

    <Fact>
    Public Sub ChequesSeAsientanYUnRangoAlRevesNoIntegraNada()
        Banco()
        Desintegrar("CODDEBITO", 9301)
        Fila("DEBITOS", "CODDEBITO,CODBANCO,NUMCUENTA,CODTIPODEBITO,ANULADO,CODEMPRESA,IMPORTE,COTIZACION1,COTIZACION2,FECHA,FECHAVENCIMIENTO,NUMBOLETA,NOMBREBENE", _
            9301, 9301, "C93", 9301, 0, 1, 400, 1, 1, New Date(2039, 6, 10), New Date(2039, 6, 10), "9301", "Beneficiario")

        ' With the from-date after the to-date, the result equals the message exactly, so no
        ' dialog appeared and no entry was written.
        Dim mensaje As String = Correr(New frmIntegracionContableBancosCheques, New Date(2039, 6, 30), New Date(2039, 6, 1))
        Assert.Equal("La fecha hasta debe ser mayor a la fecha desde", mensaje)
        Assert.Equal("0 0 0", Asientos("CODDEBITO", 9301))

        ' With the range the right way round, the 400 cheque gets its entry.
        Correr(New frmIntegracionContableBancosCheques, New Date(2039, 6, 1), New Date(2039, 6, 30))
        Assert.Equal("1 400 400", Asientos("CODDEBITO", 9301))
    End Sub

    ''' <summary>Movimientos Bancarios with only the to-date, as Limpiar leaves it: the debits up to that due date.</summary>
    <Fact>
    Public Sub MovimientosBancariosAsientaLosDebitosHastaLaFecha()
        Banco()
        Desintegrar("CODDEBITO", 9302)
        Fila("DEBITOS", "CODDEBITO,CODBANCO,NUMCUENTA,CODTIPODEBITO,ANULADO,CODEMPRESA,IMPORTE,COTIZACION1,COTIZACION2,FECHA,FECHAVENCIMIENTO", _
            9302, 9301, "C93", 9301, 0, 1, 400, 1, 1, New Date(1999, 6, 10), New Date(1999, 6, 10))
        ' A main window is created and shown before the screen opens, and Using disposes it after
        ' the screen is closed.
        Integracion = New MDIIntegracion
        Using Integracion
            Integracion.Show()
            Dim pantalla As New IntegracionContable.MovimientosBancarios
            pantalla.Show()
            ' Checking FlatCheckBox2 and filling only Fecha2 makes the screen work from the
            ' to-date alone.
            pantalla.FlatCheckBox2.Checked = True
            pantalla.Fecha2.Text = "30/06/1999"
            ' Its dialogs are answered with OK, and the 400 debit, due before the to-date, must
            ' get one entry of 400 per side.
            Apretar(pantalla.cmdProcesar, DialogResult.OK)
            pantalla.Close()
        End Using

        Assert.Equal("1 400 400", Asientos("CODDEBITO", 9302))
    End Sub

    <Fact>
    Public Sub PagosAProveedoresSeAsientanSalvoQueFalteLaCuentaDeDiferenciaDeCambio()
        Sesion()
        Desintegrar("CODPAGANZAS", 9301)
        ' Payment type 9301 carries account 9313 for the 800 payment to supplier 9301 inserted
        ' next.
        Fila("TIPOPAGO", "CODTIPOPAGO,NUMTIPOPAGO,DESTIPOPAGO,CODPLANCUENTA,CODEMPRESA", 9301, "T93", "Transferencia 9", 9313, 1)
        Fila("PAGANZAS", "CODPAGANZAS,CODPROVEEDOR,CODTIPOPAGO,CODSUCURSAL,CODCOMPROBANTE,NUMCOMPROBANTE,IMPORTE,COTIZACION1,FECHAPAGO,CODEMPRESA", _
            9301, 9301, 9301, 9301, 9301, "O9301", 800, 1, New Date(2039, 7, 10), 1)
        ' A company's exchange-difference types are shared with other tests: this one goes at the end.
        Fila("TIPOGASTODET", "CODTIPOGASTODET,NUMTIPOGASTODET,DESTIPOGASTODET,CODPLANCUENTA,CODEMPRESA", 9302, "DCP", "Diferencia de cambio", Nothing, 1)
        Try
            ' While the exchange-difference type has no account, the screen reports it in a dialog
            ' and the payment stays without an entry.
            Dim dialogos As String = Correr(New frmIntegracionContableProveedores, New Date(2039, 7, 1), New Date(2039, 7, 31))
            Assert.StartsWith("Diferencias de Cambios;", dialogos)
            Assert.Equal("0 0 0", Asientos("CODPAGANZAS", 9301))

            ' Giving the type account 9314 lets the same range integrate the 800 payment.
            Ejecutar("UPDATE TIPOGASTODET SET CODPLANCUENTA = 9314 WHERE CODTIPOGASTODET = 9302")
            Correr(New frmIntegracionContableProveedores, New Date(2039, 7, 1), New Date(2039, 7, 31))
            Assert.Equal("1 800 800", Asientos("CODPAGANZAS", 9301))
        Finally
            ' The type is removed even if an assert fails, so other tests of company 1 never see
            ' it.
            Ejecutar("DELETE FROM TIPOGASTODET WHERE CODTIPOGASTODET = 9302")
        End Try
    End Sub

    <Fact>
    Public Sub DevolucionesDeComprasSeAsientanPorMovimiento()
        Sesion()
        Desintegrar("CODDEVOLUCIONCOMPRA", 9301)
        Fila("DEVOLUCIONCOMPRA", "CODDEVOLUCION,NUMDEVOLUCION,CODEMPRESA,CODSUCURSAL,CODPROVEEDOR,CODCOMPROBANTE,CODMONEDA,COTIZACION1,COTIZACION2,TOTALEXENTA,TOTALGRAVADA,TOTALIVA,TOTALDESCUENTO,FECHADEVOLUCION", _
            9301, "D9301", 1, 9301, 9301, 9301, Moneda, 1, 1, 200, 0, 0, 0, New Date(2039, 8, 10))
        Fila("DEVOLUCIONCOMPRADETALLE", "CODDEVOLUCION,CODPRODUCTO,COSTOBRUTO,CANTIDADDEVUELTA,IVA", 9301, 9301, 100, 2, 0)

        Correr(New frmIntegracionContableDevolucionCompra, New Date(2039, 8, 1), New Date(2039, 8, 31))

        ' Two units at cost 100 with no VAT or discount give 200 per side.
        Assert.Equal("1 200 200", Asientos("CODDEVOLUCIONCOMPRA", 9301))
    End Sub

    ' Empleado E93 del departamento 9301, que tiene todas sus cuentas.
    Private Shared Sub Empleado()
        Sesion()
        ' Department 9301 gets accounts 9315 to 9324, one per column; the advance test checks
        ' 9324, its CUENTAANTICIPOSUELDO.
        Fila("DEPARTAMENTOEMPRESA", "CODDEPARTAMENTO,NUMDEPARTAMENTO,DESDEPARTAMENTO,CODEMPRESA,CUENTASUELDO,CUENTABONIFICACION,CUENTAAGUINALDO,CUENTAVACACION,CUENTAPREAVISO,CUENTAINDEMNIZACION,CUENTAAPORTEPATRONAL,CUENTASUELDOAPAGAR,CUENTAIPSAPAGAR,CUENTAANTICIPOSUELDO", _
            9301, "D93", "Departamento 9", 1, 9315, 9316, 9317, 9318, 9319, 9320, 9321, 9322, 9323, 9324)
        Fila("EMPLEADO", "CODEMPLEADO,NUMEMPLEADO,APELLIDO,NOMBRE,CODDEPARTAMENTO", 9301, "E93", "Empleado", "Nueve", 9301)
    End Sub

    <Fact>
    Public Sub ProvisionDeSueldoSeAsientaPorMes()
        Empleado()
        Desintegrar("CODCIERRE", 9301, 9302)
        ' Type 9301 has SUMARESTA 1 and type 9302 has SUMARESTA 0; the closing rows below give
        ' 9301 an amount of 1000 and 9302 a net of 1000.
        Fila("TIPOMOVIMIENTOSUELDO", "CODTIPOMOV,NUMTIPOMOV,SUMARESTA,CODEMPRESA", 9301, "93", 1, 1)
        Fila("TIPOMOVIMIENTOSUELDO", "CODTIPOMOV,NUMTIPOMOV,SUMARESTA,CODEMPRESA", 9302, "94", 0, 1)
        For Each cierre As Object() In New Object()() {New Object() {9301, 1000, 0}, New Object() {9302, 0, 1000}}
            Fila("PROCESOCIERRE", "CODCIERRE,CODEMPLEADO,CODTIPOMOV,IMPORTEMOV,NETO,CODMONEDA,COTIZACION1,COTIZACION2,FECHADESDE,FECHAHASTA,CODEMPRESA", _
                cierre(0), 9301, cierre(0), cierre(1), cierre(2), Moneda, 1, 1, New Date(2039, 9, 1), New Date(2039, 9, 30), 1)
        Next

        ' The company's payroll settings are shared with other tests: they go at the end. MOVI7 is
        ' the net to pay; the others name types these rows don't use.
        Fila("SUELDOCONFIG", "CODEMPRESA,MOVI4,MOVI5,MOVI6,MOVI7,MOVI8,MOVI16,MOVI17", 1, 9392, 9393, 9394, 9302, 9395, 9396, 9397)
        Try
            Correr(New frmIntegracionProvisionSueldo, New Date(2039, 9, 1), New Date(2039, 9, 30))

            ' Only closing 9301 is checked: one entry with 1000 on each side.
            Assert.Equal("1 1000 1000", Asientos("CODCIERRE", 9301))
        Finally
            ' The settings row is deleted even when an assert fails.
            Ejecutar("DELETE FROM SUELDOCONFIG WHERE CODEMPRESA = 1")
        End Try
    End Sub

    <Fact>
    Public Sub LiquidacionMensualSeAsientaPorMes()
        Empleado()
        Banco()
        Desintegrar("CODLIQUIDACION", 9301)
        ' This settlement uses TIPO 1, and the advance test uses TIPO 2, each on its own screen.
        Fila("LIQUIDACIONBANCO", "CODLIQUIDACION,CODEMPLEADO,CODBANCO,NUMCUENTA,TIPO,IMPORTE,CODMONEDA,COTIZACION1,COTIZACION2,FECHADESDE,FECHAHASTA,CODEMPRESA", _
            9301, 9301, 9301, "C93", 1, 1500, Moneda, 1, 1, New Date(2039, 10, 1), New Date(2039, 10, 31), 1)

        Correr(New frmIntegracionLiquidacionMensual, New Date(2039, 10, 1), New Date(2039, 10, 31))

        Assert.Equal("1 1500 1500", Asientos("CODLIQUIDACION", 9301))
    End Sub

    <Fact>
    Public Sub LiquidacionDeAnticipoSeAbreDelMenuYAsientaLosAnticiposDeDosEmpleados()
        Empleado()
        Banco()
        ' A second employee in the same department, so the advances of two employees fall into one
        ' entry.
        Fila("EMPLEADO", "CODEMPLEADO,NUMEMPLEADO,APELLIDO,NOMBRE,CODDEPARTAMENTO", 9302, "E94", "Empleado", "Diez", 9301)
        Desintegrar("CODLIQUIDACION", 9302, 9303)
        For Each anticipo As Object() In New Object()() {New Object() {9302, 9301, 400}, New Object() {9303, 9302, 600}}
            Fila("LIQUIDACIONBANCO", "CODLIQUIDACION,CODEMPLEADO,CODBANCO,NUMCUENTA,TIPO,IMPORTE,CODMONEDA,COTIZACION1,COTIZACION2,FECHADESDE,FECHAHASTA,CODEMPRESA", _
                anticipo(0), anticipo(1), 9301, "C93", 2, anticipo(2), Moneda, 1, 1, New Date(2041, 2, 1), New Date(2041, 2, 15), 1)
        Next
        Integracion = New MDIIntegracion
        Using Integracion
            Integracion.Show()
            ' Abrir gets the screen through the menu item rather than creating it directly.
            Dim pantalla As frmIntegracionLiquidacionActicipo = Abrir(Of frmIntegracionLiquidacionActicipo)(Integracion.LiquidaciónDeAnticipoToolStripMenuItem)
            pantalla.Fecha1.Text = "01/02/2041"
            pantalla.Fecha2.Text = "15/02/2041"
            Apretar(pantalla.cmdIntegrar, DialogResult.Yes)
        End Using

        ' One entry for the month: the advances to the department's account, paid from the bank's.
        Assert.Equal("1 1000 1000", Asientos("CODLIQUIDACION", 9302))
        ' Both advances point at the same entry: 400 + 600 = 1000 per side.
        Assert.Equal(Valor("SELECT CODASIENTO FROM MOVIASIENTOMOVI WHERE CODLIQUIDACION = 9302"), Valor("SELECT CODASIENTO FROM MOVIASIENTOMOVI WHERE CODLIQUIDACION = 9303"))
        Assert.Equal(1000, Contar("SELECT SUM(D.IMPORTEDEBE) FROM MOVIASIENTOMOVI M INNER JOIN MOVIASIENTODET D ON D.CODASIENTO = M.CODASIENTO WHERE M.CODLIQUIDACION = 9302 AND D.CODPLANCUENTA = 9324"))
    End Sub

    <Fact>
    Public Sub TransferenciasDeProductosSeAsientanPorMovimiento()
        Sesion()
        Desintegrar("CODTRANSFERENCIA", 9301)
        Fila("PRODUCTOS", "CODPRODUCTO,DESPRODUCTO,CUENTAMERCADERIA,CODEMPRESA", 9302, "Pollito 9", 9325, 1)
        Fila("TRANFERENCIA", "CODTRANSFERENCIA,NUMTRANSFERENCIA,CODEMPRESA,CODSUCURSAL,SUCURSALDESTINO,CODCOMPROBANTE,CODMONEDA,COTIZACION1,COTIZACION2,FECHATRANSFERENCIA", _
            9301, "T9301", 1, 9301, 9301, 9301, Moneda, 1, 1, New Date(2039, 11, 10))
        Fila("TRANSFERENCIASDETALLE", "CODTRANSFERENCIA,CODPRODUCTO,COSTOPROMEDIO,CANTIDADTRANFERENCIA", 9301, 9301, 60, 5)
        ' The company's production settings are shared with other tests: they are put back at the end.
        Dim polloFaenado As Object = Valor("SELECT CUENTAPOLLOFAENADO FROM CONFIGURACION WHERE CODEMPRESA = 1")
        ' CODPOLLITO is product 9302, created above with merchandise account 9325.
        Fila("PRODUCCIONCONFIG", "CODEMPRESA,CODPOLLITO,CODPOLLO", 1, 9302, 9303)
        Ejecutar("UPDATE CONFIGURACION SET CUENTAPOLLOFAENADO = 9326 WHERE CODEMPRESA = 1")
        Try
            Correr(New TransferenciasProductos, New Date(2039, 11, 1), New Date(2039, 11, 30))

            ' Five units at average cost 60: 5 × 60 = 300 per side.
            Assert.Equal("1 300 300", Asientos("CODTRANSFERENCIA", 9301))
        Finally
            Ejecutar("DELETE FROM PRODUCCIONCONFIG WHERE CODEMPRESA = 1; UPDATE CONFIGURACION SET CUENTAPOLLOFAENADO = @0 WHERE CODEMPRESA = 1", polloFaenado)
        End Try
    End Sub

    <Fact>
    Public Sub AjustesSeAsientanPorMovimiento()
        Sesion()
        Desintegrar("CODAJUSTE", 9301)
        Fila("AJUSTE", "CODAJUSTE,NUMAJUSTE,CODEMPRESA,CODSUCURSAL,CODCOMPROBANTE,TIPOAJUSTE,CODMONEDA,COTIZACION1,COTIZACION2,FECHAAJUSTE", _
            9301, 9301, 1, 9301, 9301, 0, Moneda, 1, 1, New Date(2039, 12, 10))
        Fila("AJUSTEDETALLE", "CODAJUSTE,CODPRODUCTO,CANTIDADAJUSTE,COSTOPROMEDIO", 9301, 9301, 3, 50)

        Correr(New Ajustes, New Date(2039, 12, 1), New Date(2039, 12, 31))

        ' Three units at average cost 50: 3 × 50 = 150 per side.
        Assert.Equal("1 150 150", Asientos("CODAJUSTE", 9301))
    End Sub

    <Fact>
    Public Sub OrdenesDeProduccionDeBalanceadosSeAsientanPorMovimiento()
        Sesion()
        Desintegrar("CODORDENPRODUCCION", 9301)
        Fila("ORDENPRODUCCION", "CODORDENPRODUCCION,NUMEROOP,CODEMPRESA,CODSUCURSAL,CODMONEDA,COTIZACION1,COTIZACION2,FECHAOP", _
            9301, "O9301", 1, 9301, Moneda, 1, 1, New Date(2040, 1, 10))
        Fila("ORDENPRODUCCIONMATERIAPRIMA", "CODORDENPRODUCCION,CODPRODUCTO,CODPRODUCTOMATERIAPRIMA,CANTIDAD,COSTO", 9301, 9301, 9301, 4, 25)

        Correr(New OrdenProduccionBalanceados, New Date(2040, 1, 1), New Date(2040, 1, 31))

        ' Four units of raw material at cost 25: 4 × 25 = 100 per side.
        Assert.Equal("1 100 100", Asientos("CODORDENPRODUCCION", 9301))
    End Sub

    <Fact>
    Public Sub ProduccionDeMataderoSeAsientaPorMovimiento()
        Sesion()
        Desintegrar("CODPRODUCCIONMATADERO", 9301)
        Fila("PRODUCCIONMATADERO", "CODPRODUCCION,NUMPRODUCCION,CODEMPRESA,CODSUCURSAL,CODMONEDA,COTIZACION1,COTIZACION2,FECHAPRODUCCION", _
            9301, "M9301", 1, 9301, Moneda, 1, 1, New Date(2040, 2, 10))
        Fila("PRODUCCIONMATADEROINGRESO", "CODPRODUCCION,CODPRODUCTO,CANTIDAD,PESO,COSTO", 9301, 9301, 10, 20, 7)

        Correr(New ProduccionMatadero, New Date(2040, 2, 1), New Date(2040, 2, 29))

        ' Ten units at cost 7 give 70; the weight of 20 plays no part in the amount.
        Assert.Equal("1 70 70", Asientos("CODPRODUCCIONMATADERO", 9301))
    End Sub

    <Fact>
    Public Sub LaReversionDelLibroDeComprasQuitaLoIntegradoDelRango()
        Sesion()
        ' Purchase 9304 points at CONCOMPRAS 9304, which has one detail line, so it looks already
        ' integrated.
        Fila("COMPRAS", "CODCOMPRA,NUMCOMPRA,CODEMPRESA,CODSUCURSAL,CODPROVEEDOR,CODCOMPROBANTE,FECHACOMPRA,CODCONCOMPRA", 9304, "C9304", 1, 9301, 9301, 9301, New Date(2040, 3, 10), 9304)
        Fila("CONCOMPRAS", "CODCONCOMPRA,CODCOMPRA,CODEMPRESA", 9304, 9304, 1)
        Fila("CONCOMPRASDETALLE", "CODCONCOMPRA,CONLINEA,CODPLANCUENTA", 9304, 1, 9301)

        Correr(New frmReversionContableCompras, New Date(2040, 3, 1), New Date(2040, 3, 31))

        Assert.Equal(0, Contar("SELECT COUNT(*) FROM CONCOMPRAS WHERE CODCONCOMPRA = 9304"))
        Assert.Equal(0, Contar("SELECT COUNT(*) FROM CONCOMPRASDETALLE WHERE CODCONCOMPRA = 9304"))
        ' Besides deleting the book rows, the reversal sets the purchase's link back to NULL.
        Assert.Equal(DBNull.Value, Valor("SELECT CODCONCOMPRA FROM COMPRAS WHERE CODCOMPRA = 9304"))
    End Sub

    <Fact>
    Public Sub LaReversionDelLibroDeVentasQuitaLoIntegradoDelRango()
        Sesion()
        ' A sale with ESTADO 0 inside the range, with its CONVENTAS row and one detail line.
        Fila("VENTAS", "CODVENTA,NUMVENTA,CODEMPRESA,CODSUCURSAL,CODCOMPROBANTE,ESTADO,FECHAVENTA", 9301, "V9301", 1, 9301, 9301, 0, New Date(2040, 4, 10))
        Fila("CONVENTAS", "CODCONVENTAS,CODVENTA,CODEMPRESA", 9301, 9301, 1)
        Fila("CONVENTASDETALLE", "CODCONVENTAS,CODPLANCUENTA", 9301, 9301)

        Correr(New ReversionIntegracionContableVentas, New Date(2040, 4, 1), New Date(2040, 4, 30))

        Assert.Equal(0, Contar("SELECT COUNT(*) FROM CONVENTAS WHERE CODCONVENTAS = 9301"))
        Assert.Equal(0, Contar("SELECT COUNT(*) FROM CONVENTASDETALLE WHERE CODCONVENTAS = 9301"))
    End Sub

    ''' <summary>
    ''' An entry of the document passed to the accounts (ASIENTOS 93xx) is deleted and the movement
    ''' entry freed; one of another entry date stays.
    ''' </summary>
    <Theory>
    <InlineData("ReversionAsientosPagos", "PAGANZAS", "CODPAGANZAS", "FECHAPAGO", 5)>
    <InlineData("ReversionAsientosCostoVentas", "VENTAS", "CODVENTA", "FECHAVENTA", 6)>
    <InlineData("ReversionAsientosCobranzas", "COBRANZAS", "CODCOBRANZA", "FECHACOBRO", 7)>
    <InlineData("ReversionAsientosDevolucion", "DEVOLUCION", "CODDEVOLUCION", "FECHADEVOLUCION", 8)>
    Public Sub LaReversionDeAsientosBorraLosAsientosPasadosDelDia(ByVal pantalla As String, ByVal tabla As String, ByVal clave As String, ByVal fecha As String, ByVal mes As Integer)
        Sesion()
        ' mes gives each screen its own day, so the four cases never touch each other's rows.
        Dim dia As New Date(2040, mes, 10)
        ' Each case has two documents: asiento 0 is code 9302 with entry 9300 + mes × 10, dated
        ' dia, and asiento 1 is 9303 with the next entry number, dated one day later. For mes 5
        ' the entries are 9350 and 9351.
        For Each asiento As Integer In New Integer() {0, 1}
            Dim codigo As Long = 9302 + asiento
            Dim contable As Long = 9300 + mes * 10 + asiento
            Ejecutar("DELETE FROM MOVIASIENTOMOVI WHERE " & clave & " = @0", codigo)
            ' Each pass takes MAX + 1 after the previous pass has inserted its row, so the two
            ' movement entries get different codes.
            Dim movimiento As Long = CLng(Valor("SELECT ISNULL(MAX(CODASIENTO), 0) + 1 FROM MOVIASIENTO"))
            ' VENTAS gets ESTADO 0 where the other tables get CODEMPRESA 1.
            Fila(tabla, clave & "," & fecha & "," & If(tabla = "VENTAS", "ESTADO", "CODEMPRESA"), codigo, dia, If(tabla = "VENTAS", 0, 1))
            Fila("MOVIASIENTO", "CODASIENTO,CODSUCURSAL,CODEMPRESA,FECHAASIENTO,CODASIENTOCONTA", movimiento, 9301, 1, dia.AddDays(asiento), contable)
            Fila("MOVIASIENTOMOVI", "CODASIENTO," & clave, movimiento, codigo)
            Fila("ASIENTOS", "CODASIENTO,CODEMPRESA,FECHAASIENTO,CODMONEDA,CODUSUARIO,CODCENTRO,CODSUCURSAL,NUMASIENTO,COTIZACION1,COTIZACION2,MARCACIERRE,GENERADO,HISTORICO,FECGRA,ELIMINADO", contable, 1, dia.AddDays(asiento), Moneda, 1, 9301, 9301, contable, 1, 1, 0, 1, 0, dia, 0)
            Fila("DETASIENTO", "CODASIENTO,CODDETASIENTO,CODPLANCUENTA,IMPORTED,IMPORTEH", contable, 1, 9301, 100, 0)
        Next

        ' The screen is created by name from the program's assembly under Integracion_Contable,
        ' and the range and the entry date are all set to dia.
        Correr(CType(Activator.CreateInstance(GetType(frmIntegracionContable).Assembly.GetType("Integracion_Contable." & pantalla)), frmIntegracionContable), dia, dia, asiento:=dia)

        Assert.Equal(0, Contar("SELECT COUNT(*) FROM ASIENTOS WHERE CODASIENTO = @0", 9300 + mes * 10))
        Assert.Equal(0, Contar("SELECT COUNT(*) FROM DETASIENTO WHERE CODASIENTO = @0", 9300 + mes * 10))
        ' MAX over the movement entries of document 9302 is NULL whether CODASIENTOCONTA was
        ' cleared or no row is left.
        Assert.Equal(DBNull.Value, Valor("SELECT MAX(CODASIENTOCONTA) FROM MOVIASIENTO M INNER JOIN MOVIASIENTOMOVI V ON V.CODASIENTO = M.CODASIENTO WHERE V." & clave & " = 9302"))
        ' The entry dated the next day lies outside the range and stays in place.
        Assert.Equal(1, Contar("SELECT COUNT(*) FROM ASIENTOS WHERE CODASIENTO = @0", 9301 + mes * 10))
    End Sub

End Class
